' Turns performance resource messages from the run-time trace reader into periodic usage rows,
' driven by a computation table that lists which resources to track and how. StartUP loads that
' table from the caller or from Compute.csv, registers a reader task through Add and builds the
' key-to-counter map in BuildupKeys. PerformanceHit finds the message in the reader's buffer and
' records its position, which PerformanceDump then reads. PerformanceDump parses the message per
' category into keys and values and passes them to SavetheResult. SavetheResult looks up the
' counter and calls DoMath, which accumulates values and appends rows to the usage table handed
' back to the batch by todtUsage. Option Compare Text makes = and Select Case string tests
' case-insensitive, while .Equals stays case-sensitive.
Option Compare Text
Option Explicit On
Option Strict On

Public Class clsPerformance
    Implements StandardTasks
#Region "Data Base"
    ''' <summary>
    ''' Registers the column layout of one of the two performance tables; each spec entry is name,
    ''' type and optional length, separated by "|". Returns False for any other table type.
    ''' </summary>
    Public Shared Function DataBaseDef(ByVal Type As modData.dbTable) As Boolean
        If Type = modData.dbTable.Resource_Computation Then
            ' The computation table is keyed on Idx alone and has no aging; its column order
            ' matches the Computation enum.
            Return modData.DataTables.Add(dbTable.Resource_Computation.ToString, "Idx,A|Resource,S,16|ResourceID,S,32|SubResource,S,32|Computation,S,16|TimeInterval,I|Operator,S,4|Threshold,I|Checked,S,10|Description,S,32", "Idx", "", modData.Agging.None, True)
        ElseIf Type = modData.dbTable.Resource_Usage Then
            ' The usage table uses a composite key of Idx, Start, NodeID and ResourceIDX, names
            ' Start in the next argument, and uses Normal aging; its column order matches the
            ' Usage enum.
            Return modData.DataTables.Add(dbTable.Resource_Usage.ToString, "Idx,A|Start,D|NodeID,I|ResourceIDX,I|Value,F", "Idx|Start|NodeID|ResourceIDX", "Start", modData.Agging.Normal, True)
        Else
            Return False
        End If
    End Function
#End Region
#Region "Internal Classes"
    ''' <summary>
    ''' Holds two counters per computation row, at positions (Idx-1)*2 and (Idx-1)*2+1, for node 1
    ''' and node 2 respectively.
    ''' </summary>
    Private C_Counters As Counter()
    Private c_Perflogger As clsCSVLogger
    Private c_Batch As clsBatch
    Private c_RTT As clsRTTReader
    ''' <summary>
    ''' Start offset and remaining length of the matched message inside the reader's buffer, set by
    ''' PerformanceHit and read by PerformanceDump.
    ''' </summary>
    Private c_MsgStart As Integer
    Private c_MSGLength As Integer
    Private c_DT_Usage As DataTable
    Private c_DT_Compute As DataTable
    ''' <summary>
    ''' True only when the computation table was loaded from Compute.csv, so todtCompute hands it
    ''' back to the batch only in that case.
    ''' </summary>
    Private C_DT_ComputeSave As Boolean
    Private c_Msg As String
    ''' <summary>
    ''' Column ordinals of the usage table, in the same order as its definition in DataBaseDef.
    ''' </summary>
    Public Enum Usage
        Idx
        Start
        NodeID
        ResourceIDX
        Value
    End Enum
    ''' <summary>
    ''' Column ordinals of the computation table, in the same order as its definition in
    ''' DataBaseDef.
    ''' </summary>
    Public Enum Computation
        Idx
        Resource
        ResourceID
        SubResource
        Computation
        TimeInterval
        OperatorType
        Threshold
        Checked
        Desciption
    End Enum

    ''' <summary>
    ''' Running state for one resource on one node, reset after every usage row written by DoMath.
    ''' </summary>
    Public Class Counter
        Friend Value As Single
        Friend StartSec As Integer 'Keeps Updard the Start time;
        Friend Sum As Single
        Friend Count As Integer
        ''' <summary>
        ''' Previous sample for the Difference computation; MakeCounter also sets it to -1 to mark a
        ''' slot as already claimed.
        ''' </summary>
        Friend LastValue As Single
        ''' <summary>
        ''' Seconds elapsed since StartSecTemp; once it reaches 900, DoMath writes a result even if
        ''' it fails the threshold test.
        ''' </summary>
        Friend lastResultComputedCount As Integer
        ''' <summary>
        ''' Start of the whole period since the last written row; unlike StartSec, it is set only
        ''' when it is zero.
        ''' </summary>
        Friend StartSecTemp As Integer
    End Class
    ''' <summary>
    ''' Maps Resource &amp; ResourceID &amp; SubResource &amp; node number to an index into
    ''' C_Counters.
    ''' </summary>
    Private c_LookUp As New Generic.Dictionary(Of String, Integer)
#End Region
#Region "Run Time Variables"
    Private c_Node As Integer
    Private c_NumSec As Integer
    Private c_Date As Date
    Private c_Key As String
    Private c_PerformanceActive As Boolean
    ''' <summary>
    ''' StartUP overwrites this from the options for H8K devices.
    ''' </summary>
    Private c_PerformanceThresholdActive As Boolean = True
#End Region
#Region "PerformanceHit"
    ''' <summary>
    ''' Marker bytes that PerformanceHit searches for within the user part of the reader's buffer.
    ''' </summary>
    Private b_Msg As Byte() = StrToByte("RTT_RES_VAL:")
    Friend Sub New()
    End Sub
    ''' <summary>
    ''' Sets up collection only for H8K devices with DoPerformanceCollection enabled; otherwise no
    ''' task is registered and the class stays idle.
    ''' </summary>
    Friend Sub StartUP(ByVal Batch As clsBatch, ByVal ComputeDT As DataTable)
        c_Batch = Batch
        c_RTT = Batch.bt_RTT
        If c_Batch.bt_CurrentDeviceType = DevType.H8K Then
            c_PerformanceActive = Batch.bt_Options.BoolOpt("DoPerformanceCollection", False)
            c_PerformanceThresholdActive = Batch.bt_Options.BoolOpt("enablePerformanceThreshold", False)

            If c_PerformanceActive Then
                If OPT_SaveAllPerformanceEvents Then c_Perflogger = New clsCSVLogger(Batch.bt_SaveDir & "PerformanceDetails.csv", "Date,Data")
                c_DT_Usage = DataTables.InitDT(dbTable.Resource_Usage)
                ' Both batch callbacks are registered before the Compute.csv check, so todtUsage
                ' still runs even when setup stops early below.
                c_Batch.AddBatchData(dbTable.Resource_Usage, New UpdateDataTable(AddressOf todtUsage), "", True, False, True, False, "Idx|Start|Asc")
                c_Batch.AddBatchData(dbTable.Resource_Computation, New UpdateDataTable(AddressOf todtCompute), "", True, False, True, False, "|Resource|Asc")
                ' An empty or missing caller table falls back to Compute.csv in the save
                ' directory; if that file is absent, setup exits before the task and counters
                ' exist.
                If ComputeDT Is Nothing OrElse ComputeDT.Rows.Count = 0 Then
                    ComputeDT = DataTables.InitDT(dbTable.Resource_Computation)
                    Dim f As String = c_Batch.bt_SaveDir & "Compute.csv"
                    If Not IO.File.Exists(f) Then
                        Log("Info -- Unable to Find file=" & f & " It must be available to do Performance Calculation for name=" & c_Batch.bt_Name)
                        Exit Sub
                    Else
                        CSVtoDT(f, ComputeDT)
                        ' Marks the table as loaded here, so todtCompute exports it with the batch
                        ' data.
                        C_DT_ComputeSave = True
                    End If
                Else
                    ' A table supplied by the caller is not exported again.
                    C_DT_ComputeSave = False
                End If
                ' The reader task is registered before c_DT_Compute is set, but its handlers only
                ' use the table when messages are processed.
                If c_RTT IsNot Nothing Then Add()
                c_DT_Compute = ComputeDT
                BuildupKeys()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Creates counters and lookup keys from the computation table. It requires Idx values 1..n
    ''' that match the row order, because DoMath reaches rows by position Idx\2.
    ''' </summary>
    Public Sub BuildupKeys()
        Try
            Dim ix As Integer
            Dim Key As String
            ' Keys are built only once; a second call leaves the existing map unchanged.
            If c_LookUp.Count > 0 Then Exit Sub
            ' Two slots per row; for 5 rows the array spans indexes 0 to 9.
            ReDim C_Counters((c_DT_Compute.Rows.Count * 2) - 1)
            For Each r As DataRow In c_DT_Compute.Rows
                ' Idx 3 gives slots 4 and 5; an Idx larger than the row count goes past the array,
                ' which the catch logs, and any remaining rows get no keys.
                ix = ((CInt(r(0)) - 1) * 2)
                ' The digits 1 and 2 appended below are node numbers, matching the c_Node suffix
                ' that SavetheResult adds.
                Key = r(1).ToString & r(2).ToString & r(3).ToString
                MakeCounter(Key & 1, r, ix)
                MakeCounter(Key & 2, r, ix + 1)
            Next
        Catch ex As Exception
            Log("BuildUpKeys", ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Links one key to one counter slot; a key already present is logged and skipped.
    ''' </summary>
    Private Sub MakeCounter(ByVal key As String, ByVal r As DataRow, ByVal idx As Integer)
        If c_LookUp.ContainsKey(key) Then
            Log("Trying to Add Duplicate Key to Computatiton Table key=" & key & " for name=" & c_Batch.bt_Name)
        Else
            ' LastValue -1 marks a slot that another key has already taken. Reuse is logged, but
            ' the key is still added, so both keys then share that counter.
            If C_Counters(idx) Is Nothing Then C_Counters(idx) = New Counter
            If C_Counters(idx).LastValue = -1 Then
                Log("Warning -- Performance found a duplicate Idx value of " & idx & " for name=" & c_Batch.bt_Name)
            Else
                C_Counters(idx).LastValue = -1
            End If
            ' These license rows have a ResourceID with a trailing space, while PerformanceDump
            ' builds keys from the trimmed name, so the space is removed here to let the lookups
            ' match.
            If key.Equals("SIZINGUsed_Encryption_Licenses Used_Encryption_Licenses1") Then
                key = "SIZINGUsed_Encryption_LicensesUsed_Encryption_Licenses1"
            ElseIf key.Equals("SIZINGUsed_Encryption_Licenses Used_Encryption_Licenses2") Then
                key = "SIZINGUsed_Encryption_LicensesUsed_Encryption_Licenses2"
            End If
            If key.Equals("SIZINGUsed_Essential_Licenses Used_Essential_Licenses1") Then
                key = "SIZINGUsed_Essential_LicensesUsed_Essential_Licenses1"
            ElseIf key.Equals("SIZINGUsed_Essential_Licenses Used_Essential_Licenses2") Then
                key = "SIZINGUsed_Essential_LicensesUsed_Essential_Licenses2"
            End If
            If key.Equals("SIZINGUsed_Basic_Licenses Used_Basic_Licenses1") Then
                key = "SIZINGUsed_Basic_LicensesUsed_Basic_Licenses1"
            ElseIf key.Equals("SIZINGUsed_Basic_Licenses Used_Basic_Licenses2") Then
                key = "SIZINGUsed_Basic_LicensesUsed_Basic_Licenses2"
            End If

            c_LookUp.Add(key, idx)
        End If
    End Sub
    ''' <summary>
    ''' Closes the detail CSV logger, if StartUP created one.
    ''' </summary>
    Private Sub Close() Implements StandardTasks.Close
        If c_Perflogger IsNot Nothing Then c_Perflogger.Close()
    End Sub
    Private Sub Clear() Implements StandardTasks.Clear
        Nop()
    End Sub
    Private Sub ReadFilesComplete() Implements StandardTasks.ReadFilesComplete
        Nop()
    End Sub
    Private Function Name() As String Implements StandardTasks.Name
        Return "Performance Task"
    End Function
    ''' <summary>
    ''' Registers this class with the trace reader: PerformanceHit locates the message, and
    ''' PerformanceDump processes it using the offsets that PerformanceHit stored.
    ''' </summary>
    Public Sub Add()
        Dim p As New clsRTTReader.clsTask
        p.TaskName = "Performance"
        p.Hit = AddressOf PerformanceHit
        p.Task = AddressOf PerformanceDump
        p.TaskStr = StrToByte("OP_RTT_RES_VAL")
        p.Active = True
        c_RTT.c_Tasks.Add(p)
    End Sub
    ''' <summary>
    ''' Returns True only when the marker is found past position 0 in the user region, and records
    ''' where the message begins.
    ''' </summary>
    Private Function PerformanceHit() As Boolean
        With c_RTT
            ' Searches only the c_UserLength bytes starting at c_UserStart in the reader's shared
            ' array.
            c_MsgStart = FindStr(.c_ar, .c_UserStart, .c_UserLength, b_Msg)
            If c_MsgStart > 0 Then
                ' Length from the marker to the end of the user region; for example, UserStart
                ' 100, UserLength 80 and a match at 130 give 50.
                c_MSGLength = .c_UserLength - (c_MsgStart - .c_UserStart)
                Return True
            End If
        End With
        Return False
    End Function
#End Region
#Region "PerformanceDump"
    ''' <summary>
    ''' Parses one performance message and sends each value through SavetheResult. Any conversion or
    ''' index error in an entry abandons the rest of the message, and the catch at the end logs it
    ''' once.
    ''' </summary>
    Private Sub PerformanceDump()
        Dim s As String = ""
        Dim s1 As String()
        Dim i2 As Integer = 0
        Dim m1 As String
        Try
            With c_RTT
                ' Copies the region located by PerformanceHit into the reader's message object,
                ' which supplies the text parsed below.
                .c_Msg.UpdateMsg(c_RTT.c_ar, c_MsgStart, c_MSGLength)
                .c_Msg.UpdateLen(b_Msg.Length)
                s = .c_Msg.toStr
                ' The first three comma fields are name=value pairs for category, sub-resource and
                ' values; the limit of 4 keeps any remaining commas inside the last field.
                s1 = Split(s, ",", 4)
                c_Node = c_Batch.bt_Files.CurrentFile.NodeID
                ' Files with no node ID are counted as node 1, so they use the first counter of
                ' each pair.
                If c_Node = 0 Then c_Node = 1
                Dim Cat As String = Trim(Split(s1(0), "=")(1))
                Dim Sub1 As String = Trim(Split(s1(1), "=")(1))
                Dim valueOnly As String = Split(s1(2), "=")(1)
                Dim val As Single = 0
                c_NumSec = .c_NumSec
                c_Date = ToDate(.c_NumSec, .c_uSec)

                ' Values are separated by ";"; the empty piece after a trailing semicolon is
                ' skipped.
                For Each s2 As String In Split(valueOnly, ";")
                    If s2.Equals("") Then Continue For
                    Dim Key As String = ""
                    Select Case Cat
                        ' Expects an instance name followed by four dash-separated numbers and
                        ' saves their mean; "q1-2-4-6-8" gives key suffix "q" and value 5.
                        Case "QUEUES"
                            s1 = Split(s2, "-")
                            Key = Cat & Sub1 & InstanceConvert(s1(0))
                            If s1.Length = 5 Then
                                val = 0
                                For i3 As Integer = 1 To 4
                                    val += CSng(s1(i3))
                                Next
                                SavetheResult(val / 4, Key, Sub1)
                            Else
                                lg.LogOnce("Warning -- Performance Queues Data not 4 Items --> " & s2 & " for name=" & c_Batch.bt_Name)
                            End If
                        ' Averages every dash-separated part after the instance name; a part that
                        ' fails to convert adds 0 but still counts, so "db-10-x-20" gives 30/3 =
                        ' 10.
                        Case "DATABASE"
                            s1 = Split(s2, "-")
                            Dim i As Single = 0
                            Key = Cat & Sub1 & InstanceConvert(s1(0))
                            For i1 As Integer = 1 To s1.Length - 1
                                Try
                                    i = i + CSng(s1(i1))
                                Catch ex As Exception

                                End Try
                            Next
                            ' With no parts after the instance name, this is 0/0 in Single
                            ' arithmetic, which yields NaN rather than an exception.
                            i = i / (s1.Length - 1)
                            SavetheResult(i, Key, Sub1)
                        ' Performance entries use the converted sub-resource name twice in the
                        ' key.
                        Case "PERFORMANCE"
                            Sub1 = InstanceConvert(Sub1)
                            Key = Cat & Sub1 & Sub1
                            ' The delay samples come after RTD: in the tenth comma field of the
                            ' whole message, so the text is split again with a larger limit.
                            If Sub1.StartsWith("XChannel-Delay") Then
                                s1 = Split(s, ",", 10)
                                s1(2) = s1(2).Replace("value=", "")
                                val = 0
                                If s1.Length = 10 AndAlso s1(9).StartsWith("RTD:") Then
                                    s1 = Split(s1(9).Replace("RTD:", ""), ",")
                                    '19:05:02.575:AMF[610498.575] |PERFORMANCE   |Performance:5802|RC=info,name=.XChannel-Delay[0],value=0 70,0,1000,2,7,5000,40,2000,200,875,1000,500,2000,1467,500,10000,1333,14000,1875,2625,3500,7000,9750,8000,3000,3000,1000,1875,1500,1800,2000,2625,2500,2125,2250,2077,2567,1750,8500,2167,2286,2857,9333,3000,5700,976,2000,4000,3500,6000,3000,1714,6167,4083,5000,7000,3000,2000,2250,630,2000,4000,20000,2667,3125,9000,7600,1455,42912,1875,15000,3333,4000,3750,2857,4333,2714,6667,16000,2667,6667,2600,7375,4500,3750,7500,222496,3000,7143,14000,2857,4250,462415,2800,2714,12500,7600,2657,500,3455,2071,6667,6667,2750,14000,3500,4000,2833,1200,2333,834,808,4200,9750,8167,1833,5000,5500,3000,3000,4750,5667,1000,9400,881,5000,4000,1000,1800,2000,2500,2000,2750,3200,3000,9000,2000,1333,7000,1200,2000,2000,2000,2500,1250,2300,7000,2500,4500,2286,3000,1000,1667,2750,1250,1750,1750,833,1000,2500,2000,9000,1000,5000,2000,3667,10000,3500,1400,5000,1310,4000,4600,1000,4400,5750,4000,4000,1000,2000,1580,400,2500,2750,3333,4000,1000,1750,2333,3000,5000,763,1200,4000,3000,1200,2222,2667,2667,1400,2143,58000,1143,4700,1000,6500,1214,1800,1000,3429,3750,2600,2000,818,8250,625,2250,7250,1250,3125,3500,9000,2800,5000,1833,875,3000,1875,11000,5250,2000,2000,2000,1000,1250,1833,1000,1900,2000,7000,369,5750,10500,2000,5750,968,750,1750,500,2500,1000,69500,1214,5000,2143,5000,1250,4200,4500,1500,1202,2000,2000,296,10500,50000,3479,5333,5000,1200,1250,2778,958,2600,2500,2500,4000,3700,4000,2500,3750,3429,1769,1000,2571,3750,4000,2500,25000,1000,8667,2500,1000,12000,6000,2500,1000,227,4000,2667,1333,1250,500,1118,1200,1750,1667,2000,0,1600,1500,4000

                                    If s1.Length = 301 Then
                                        ' Uses the first 300 of the 301 values as five 60-sample
                                        ' blocks and saves each block's mean separately under the
                                        ' same key; the final value is not used.
                                        For iy As Integer = 0 To 4
                                            Dim SUM As Single = 0
                                            Dim Count As Integer = 0
                                            For ix As Integer = iy * 60 To ((iy + 1) * 60) - 1
                                                If s1(ix).Equals("") Then
                                                    Count += 1
                                                Else
                                                    SUM += CSng(s1(ix))
                                                End If
                                            Next
                                            ' More than 5 blanks in a block saves 1000 instead of
                                            ' a mean; with 3 blanks and a sum of 570, the mean is
                                            ' 570/57 = 10.
                                            If Count > 5 Then
                                                val = 1000
                                            Else
                                                val = SUM / (60 - Count)
                                            End If
                                            SavetheResult(val, Key, Sub1)
                                        Next
                                    Else
                                        lg.LogOnce("Warning -- Performance Dump Invalid XChannel-Delay contains " & s1.Length & " responses s=" & s & " for name=" & c_Batch.bt_Name)
                                    End If
                                Else
                                    lg.LogOnce("Error -- Performance Dump Invalid XChannel-Delay String=" & s & " for name=" & c_Batch.bt_Name)
                                End If
                            ElseIf Sub1.StartsWith("CALL_LOAD") Then

                                '19:05:52.982:AMF[610498.982] |PERFORMANCE   |Performance:5793|RC=info,name=.CALL_LOAD.Current_Total,value=TotalCalls-0;0;2;0;0;0;0- 5Min-142;
                                '19:05:52.982:AMF[610498.982] |PERFORMANCE   |Performance:5794|RC=info,name=.CALL_LOAD.Current_Total,value=TotalReg-0;0;5;0;0;0;0- 5Min-131.4;ProxyReg-0;0;1;0;0;0;0- 5Min-25;Reg-0;0;4;0;0;0;0- 5Min-106.4;
                                '19:05:52.983:AMF[610498.983] |PERFORMANCE   |Performance:5795|RC=info,name=.CALL_LOAD.Signaling.AMF,value=10Sec-1.095;1Min-1.095;5Min-1.095;10Min-1.1;30Min-1.038;1Hour-0.81;24Hours-0.169;
                                s1 = Split(s2, "-")
                                ' Call-load entries are "label-value" and are filed under SIZING
                                ' with the label in the key.
                                Key = "SIZING" & Sub1 & s1(0)
                                ' A 5Min figure is multiplied by 12, so 131.4 becomes 1576.8; =
                                ' here uses Option Compare Text, so case is ignored.
                                If s1(0) = "5Min" Then
                                    s1(1) = CStr(12 * CSng(s1(1)))
                                End If
                                SavetheResult(CSng(s1(1)), Key, Sub1)
                            Else
                                ' Other performance entries save the number after the first dash.
                                s1 = Split(s2, "-")
                                SavetheResult(CSng(s1(1)), Key, Sub1)
                            End If
                        ' Log entries are "name:number".
                        Case "LOG"
                            s1 = Split(s2, ":")
                            Key = Cat & Sub1 & s1(0)
                            SavetheResult(CSng(s1(1)), Key, Sub1)
                        ' IO figures are divided by 5; disk entries use the first number under
                        ' category IODISK, and network entries use the second number.
                        Case "IO"
                            s1 = Split(s2, "-")
                            If Sub1.Equals("Disk I/O") Then
                                Cat = "IODISK"
                                Key = Cat & Sub1 & "Disk"
                                SavetheResult(CSng(s1(0)) / 5, Key, Sub1)
                            Else
                                'MONSEC:09:59:46.597:AMF[8863.597] |PERFORMANCE   |Performance:87561|RC=info,name=.IO.Net I/O:eth0(0% err),value=452-52;
                                Sub1 = Sub1.Replace(":", "")
                                ' The last character of the colon-free interface name becomes the
                                ' key suffix after "IF".
                                m1 = Sub1.Substring(Sub1.Length - 1)
                                Key = Cat & Sub1 & "IF" & m1

                                SavetheResult(CSng(s1(1)) / 5, Key, Sub1)
                            End If
                        ' CPU figures are divided by 5 for per-core values and by 10 otherwise.
                        Case "CPU"
                            m1 = ""
                            ' Each dash-separated core value is saved under "Core 0", "Core 1" and
                            ' so on, in order.
                            If Sub1.Equals("CoreCPU") Then
                                s1 = Split(s2, "-")
                                For i As Integer = 0 To s1.Length - 1
                                    SavetheResult(CSng(s1(i)) / 5, "CORECPU" & Sub1 & "Core " & i, Sub1)
                                Next
                            ElseIf Sub1.Equals("HighProcessCPU") Then
                                ' Ends processing of all remaining entries of this message; the
                                ' raw-text logging after the loop still runs.
                                Exit For
                                '09:01:43.176:AMF[8720.176] |PERFORMANCE   |Performance:26834|RC=info,name=.CPU.HighProcessCPU,value= AMF:0.0%;
                            Else
                                ' Node CPU keys end in "NodeCPU"; other CPU keys end in nothing.
                                If Sub1.Equals("NodeCPU") Then m1 = "NodeCPU"
                                s1 = Split(s2, "-")
                                ' A value without dashes uses the whole value field, not only this
                                ' entry.
                                If s1.Length = 1 Then
                                    Key = Cat & Sub1 & m1
                                    ' For example, "230" gives 23.
                                    SavetheResult(CSng(valueOnly) / 10, Key, Sub1)
                                Else
                                    '09:33:47.193:AMF[10624.193] |PERFORMANCE   |Performance:8849|RC=info,name=.CPU.NodeCPU,value=5Min23;10Min18;

                                    Key = Cat & Sub1 & InstanceConvert(s1(0))
                                    'Should Select the proper CPU
                                    SavetheResult(CSng(s1(1)) / 10, Key, Sub1)
                                End If
                            End If
                        ' A "Free-x" entry is stored as Used = 100 - x; Swap goes under SWAPUSED,
                        ' and any other labelled entry keeps its label.
                        Case "MEMORY"
                            s1 = Split(s2, "-")
                            If s1.Length > 1 Then
                                If s1(0).Equals("Free") Then
                                    Key = Cat & Sub1 & "Used"
                                    Dim i As Double = 100 - CDbl(s1(1))
                                    s1(1) = CStr(i)
                                ElseIf s1(0).Equals("Swap") Then
                                    Key = "SWAPUSED" & Sub1 & s1(0)
                                Else
                                    Key = Cat & Sub1 & s1(0)
                                End If
                                SavetheResult(CSng(s1(1)), Key, Sub1)
                            Else
                                ' Values without a label are keyed by the sub-resource alone, or
                                ' under SWAPPING for the Swapping sub-resource.
                                If Sub1.Equals("Swapping") Then
                                    Cat = "SWAPPING"
                                    Key = Cat & Sub1 & "Swapping"
                                Else
                                    Key = Cat & Sub1
                                End If
                                SavetheResult(CSng(s1(0)), Key, Sub1)
                            End If
                        ' License sizing entries that contain LASTMAX are ignored, and the others
                        ' are saved whole; all other sizing data is saved as Registration using
                        ' the whole value field.
                        Case "SIZING"
                            If Sub1.Equals("Used_Licenses") Or Sub1.Equals("Used_OSMO_Licenses") Or Sub1.Equals("Used_Encryption_Licenses") Or Sub1.Equals("Used_Essential_Licenses") Or Sub1.Equals("Used_Basic_Licenses") Then
                                'RTD:21:20:02.228:AMF[60518.228] |PERFORMANCE   |Performance:31592|RC=info,name=.SIZING.Used_Licenses,value= 1/200-16:20:02 LASTMAX 200
                                'RTD:21:20:02.228:AMF[60518.228] |PERFORMANCE   |Performance:31593|RC=info,name=.SIZING.Used_Licenses,value= 16:20:02 LASTMAX 200
                                If Not s2.Contains("LASTMAX") Then
                                    ' The trimmed license name is used twice; MakeCounter gives
                                    ' the matching table keys the same form.
                                    Key = Cat & Sub1 & Sub1
                                    SavetheResult(CSng(s2), Key, Sub1)
                                End If
                            Else
                                Key = Cat & Sub1 & "Registration"
                                SavetheResult(CSng(valueOnly), Key, Sub1)
                            End If
                        ' Disk entries are "name-total-used" and are saved as a percentage;
                        ' "sda-200-50" gives 25.
                        Case "DISK"
                            s1 = Split(s2, "-")
                            If s1.Length > 2 Then
                                Key = Cat & Sub1 & (s1(0))
                                Dim i As Double = (CDbl(s1(2)) / CDbl(s1(1)))
                                SavetheResult(CSng(i * 100), Key, Sub1)
                            End If

                    End Select
                Next

                ' Raw message text is written with its timestamp only when the option-controlled
                ' loggers are enabled.
                If c_Perflogger IsNot Nothing Then
                    c_Perflogger.c_WriteLine(c_Date & ", " & s)
                End If
                If OPT_SaveAllPerformanceEventsOneLargeFile Then
                    IO.File.AppendAllText(c_Batch.bt_SaveDir & "PerfEvents.csv", c_Date & ", " & s & vbCrLf)
                End If
            End With
        Catch ex As Exception
            ' Logged once, using the text read so far, so repeated bad messages do not flood the
            ' log.
            lg.LogOnce("Warning -- clsPerformance.PerformanceDump Invalid Data=" & s & " for name=" & c_Batch.bt_Name)
        End Try
    End Sub
    ''' <summary>
    ''' Routes one parsed value to its counter, but only if the computation row's ResourceID matches
    ''' the sub-resource that produced it.
    ''' </summary>
    Public Sub SavetheResult(ByVal Result As Single, ByVal Key As String, ByVal ResourceID As String)
#If DEBUG Then
#Else
        Try
#End If
        ' Adds the node number, giving the same form as the keys built in BuildupKeys.
        Key &= c_Node
        ' In DEBUG builds an unknown key is not caught here, so it reaches the catch in
        ' PerformanceDump and ends that message.
        Dim Idx As Integer = c_LookUp.Item(Key)
            ' The trimmed ResourceID can never equal the three license names stored with a
            ' trailing space, so those names are accepted explicitly.
            If c_DT_Compute.Rows(Idx \ 2)(2).Equals(ResourceID) _
                Or c_DT_Compute.Rows(Idx \ 2)(2).Equals("Used_Encryption_Licenses ") _
                    Or c_DT_Compute.Rows(Idx \ 2)(2).Equals("Used_Essential_Licenses ") _
                        Or c_DT_Compute.Rows(Idx \ 2)(2).Equals("Used_Basic_Licenses ") Then

                DoMath(Idx, Result)
            End If
#If DEBUG Then
#Else
        Catch ex As KeyNotFoundException
            lg.LogOnce("Info -- Performance Dump can not find key=" & Key & " for name=" & c_Batch.bt_Name)
        End Try
#End If
    End Sub
    ''' <summary>
    ''' Normalises instance names: names starting with uce and ending in 1 or 3 become uceA, and
    ''' those ending in 2 or 4 become uceB. Otherwise a final 11 or 21 becomes A, 12 or 22 becomes
    ''' B, and a lone final 1 or 2 is dropped.
    ''' </summary>
    Public Function InstanceConvert(ByVal s As String) As String
        If s.StartsWith("uce") Then
            If s.EndsWith("1") Then Return "uceA"
            If s.EndsWith("2") Then Return "uceB"
            If s.EndsWith("3") Then Return "uceA"
            If s.EndsWith("4") Then Return "uceB"
        End If
        ' The two-digit endings are tested first, so "db21" becomes "dbA" and is not cut to "db2".
        If s.EndsWith("11") Then Return s.Substring(0, s.Length - 2) & "A"
        If s.EndsWith("12") Then Return s.Substring(0, s.Length - 2) & "B"
        If s.EndsWith("21") Then Return s.Substring(0, s.Length - 2) & "A"
        If s.EndsWith("22") Then Return s.Substring(0, s.Length - 2) & "B"
        ' For example, "q1" becomes "q"; names with any other ending are returned unchanged.
        If s.EndsWith("1") Then Return s.Substring(0, s.Length - 1)
        If s.EndsWith("2") Then Return s.Substring(0, s.Length - 1)
        Return s
    End Function
    ''' <summary>
    ''' Feeds one sample into a counter and appends a usage row when a result passes the write
    ''' rules. Results are -1 while no value is available.
    ''' </summary>
    Public Function DoMath(ByVal Idx As Integer, ByVal Value As Single) As Integer
        Dim Result As Single = -1
        Try
            Dim r1 As DataRow = c_DT_Compute.Rows(Idx \ 2)
            ' The row's TimeInterval sets the window in seconds, despite the variable's name.
            Dim Threshold As Integer = CInt(r1(Computation.TimeInterval))
            Dim DoUpdate As Boolean = False

            With C_Counters(Idx)
                .Value = Value
                ' StartSec 0 means a new window starts with this sample.
                If .StartSec = 0 Then
                    .StartSec = c_NumSec
                    If .StartSecTemp = 0 Then .StartSecTemp = .StartSec
                Else
                    ' Seconds since the last written row, used below for the 900-second forced
                    ' write.
                    .lastResultComputedCount = c_NumSec - .StartSecTemp
                End If

                Select Case r1(Computation.Computation).ToString
                    Case "Nop"
                        Nop()
                    Case "Average"
                        ' A sample in the same second as the window start replaces the sum instead
                        ' of adding to it. For interval 60 and samples 10, 20 and 30 at seconds
                        ' 100, 130 and 160, the mean 20 is produced at 160.
                        If .StartSec = c_NumSec Then
                            .Sum = Value : .Count = 1
                        Else
                            .Count += 1
                            .Sum += Value
                            If c_NumSec - .StartSec >= Threshold Then
                                Result = .Sum / .Count
                            End If
                        End If
                    ' Sums the absolute changes and gives them per minute of window. Values 50, 80
                    ' and 70 at seconds 100, 130 and 160 give 40 over 1 minute, so 40.
                    Case "Difference"
                        If .StartSec = c_NumSec Then
                            .LastValue = Value
                        Else
                            .Sum += Math.Abs(.LastValue - Value)
                            .LastValue = Value
                            If c_NumSec - .StartSec >= Threshold Then
                                Dim t2 As Single = CSng((c_NumSec - .StartSec) / 60)
                                Result = .Sum / t2
                            End If
                        End If
                    ' Passes each sample straight through, so each one is a candidate for writing.
                    Case "Sum"
                        Result = Value
                    Case Else
                        Nop()
                End Select

                ' Nop and unknown computations keep -1, so they never write a row.
                If Result > -1 Then
                    ' After 900 seconds without a write, any result, including 0, is written
                    ' without the threshold test.
                    If .lastResultComputedCount >= 900 Then
                        DoUpdate = True
                    Else
                        ' Otherwise only positive results qualify; if the threshold is on, the
                        ' row's operator must hold, and an operator other than >, < or = never
                        ' writes.
                        If Result > 0 Then
                            If Not c_PerformanceThresholdActive Then
                                DoUpdate = True
                            Else
                                ' With threshold disabled, every positive result is written.
                                Dim o1 As String = r1(Computation.OperatorType).ToString
                                Dim t2 As Integer = CInt(r1(Computation.Threshold))
                                If o1.Equals(">") And Result > t2 Then DoUpdate = True
                                If o1.Equals("<") And (Result) < t2 Then DoUpdate = True
                                If o1.Equals("=") And (Result = t2) Then DoUpdate = True
                            End If
                        End If
                    End If
                End If

                ' A result that is not written leaves the window open, so Average and Difference
                ' keep accumulating and test again on later samples.
                If DoUpdate Then
                    ' ResourceIDX is the row position plus one; slot 5 gives 5\2 + 1 = 3, the same
                    ' row that SavePerformanceCounts finds with ResourceIDX - 1.
                    c_DT_Usage.Rows.Add(0, c_Date, c_Node, (Idx \ 2) + 1, Math.Round(Result, 2))
                    .lastResultComputedCount = 0
                    .StartSecTemp = 0
                    .StartSec = 0
                    .LastValue = -1
                    .Value = 0
                    .Count = 0
                    .Sum = 0
                End If
            End With
        Catch ex As Exception
            Log("clsPerformance.DoMath", ex, "")
        End Try
    End Function
    ''' <summary>
    ''' Batch callback that copies the collected usage rows into the batch's table, then writes the
    ''' optional per-event CSV.
    ''' </summary>
    Friend Sub todtUsage(ByVal dt As DataTable)
        Log("Save Performance Data for " & c_Batch.bt_Name & " with " & c_DT_Usage.Rows.Count & " Performance Events")
        For Each r As DataRow In c_DT_Usage.Rows
            dt.ImportRow(r)
        Next
        If OPT_SaveAllPerformanceCounts Then SavePerformanceCounts()
    End Sub
    ''' <summary>
    ''' Batch callback that copies the computation table only when it was loaded from Compute.csv.
    ''' </summary>
    Friend Sub todtCompute(ByVal dt As DataTable)
        If C_DT_ComputeSave Then
            For Each r As DataRow In c_DT_Compute.Rows
                dt.ImportRow(r)
            Next
        End If
    End Sub
#End Region
#Region "Performance Stuff"
    ''' <summary>
    ''' These three switches control the optional CSV outputs; they start as False.
    ''' </summary>
    Private OPT_SaveAllPerformanceEvents As Boolean = False
    Private OPT_SaveAllPerformanceEventsOneLargeFile As Boolean = False
    Private OPT_SaveAllPerformanceCounts As Boolean = False

    ''' <summary>
    ''' Writes each usage row together with its computation row, with SubResource written under the
    ''' Description heading.
    ''' </summary>
    Private Sub SavePerformanceCounts()
        Dim c1 As New clsCSVLogger(c_Batch.bt_SaveDir & "PerformanceEvents.csv", "Start,NodeID,Resource,ResourceID,Description,Value")
        Dim r1 As DataRow
        Dim ix As Integer
        For Each r As DataRow In c_DT_Usage.Rows
            ' Turns the 1-based ResourceIDX back into a row position; this depends on the same row
            ' order that DoMath used.
            ix = CInt(r(Usage.ResourceIDX)) - 1
            r1 = c_DT_Compute.Rows(ix)
            c1.c_WriteLine(CDate(r(Usage.Start)) & "," & r(Usage.NodeID).ToString & "," & r1(Computation.Resource).ToString & "," & r1(Computation.ResourceID).ToString & "," & r1(Computation.SubResource).ToString & "," & r(Usage.Value).ToString)
        Next
        c1.Close()
    End Sub
#End Region
End Class
