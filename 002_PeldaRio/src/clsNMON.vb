Option Compare Text

''' <summary>
''' Reads an NMON file. ZZZZ lines set the current time, UARG lines record each PID's type and
''' command, and TOP lines add cpu and mem events at that time. CompleteBatch then graphs each PID.
''' </summary>
Public Class clsNMON
    Private c_Batch As clsBatchforLogs

    Private c_Times As New Dictionary(Of String, Date)
    ''' <summary>
    ''' Column order Index, PID, Type, RawDate matches the rows added in GetDTforProcessNames.
    ''' </summary>
    Private Shared c_ProcessNameTbl As String = "Index,A|PID,S,8,5|Type,S,16,5|RawDate,S,256,100"
    ''' <summary>
    ''' Filled together with c_Process_Detail in the UARG branch, so both hold the same keys.
    ''' </summary>
    Private c_Process_Type As New Dictionary(Of Integer, String)
    Private c_Process_Detail As New Dictionary(Of Integer, String)
    Public Sub New(ByVal Batch As clsBatchforLogs)
        c_Batch = Batch
    End Sub

    Public Shared Sub SetupMasterData()
        DataTables.AddBatchData(dbTable.NMonProcessNames, _
                                Nothing, _
                                TN(dbTable.NMonProcessNames), _
                                True, True, False, False, "Index|PID|Asc")
        DataTables.Add(TN(dbTable.NMonProcessNames), _
                                c_ProcessNameTbl, _
                                "Index|PID", "", Agging.None, False)
    End Sub

    Public Function Process(ByVal File As clsFile_UC) As Integer
        Dim StartDate As New DateTime(624511296000000000)  'just setting the initial data so the compier does not complain
        Dim Idx As Integer
        Dim FileName As String = File.FullFileName
        Dim s As String = ""
        Dim RunNumb As Integer = 0
        Dim MsgNumb As Integer = 0
        Dim EventCount As Integer = 0
        Dim Idx2 As Integer = 0
        Dim BeginCnt As Integer = 0
        Try
            Dim Lines As String() = GetFileLines(FileName, False)
            Dim RawDate As String = ""
            Dim BeginDate As New DateTime(624511296000000000)
            Dim ProcessNumber As Integer = 0
            Dim ProcessName = ""
            For Each line In Lines
                Dim line0 As String = "", line1 As String = ""
                File.TotalLines += 1
                ' A line with too few fields throws. The outer Catch then ends the whole file, not
                ' just that line.
                Dim Ar() = line.Split(","c)
                If Ar(0).Equals("ZZZZ") Then  'get date and time
                    ' The date and time text is converted implicitly using the current culture.
                    ' Every following TOP line uses this time until the next ZZZZ.
                    BeginDate = Ar(3) & " " & Ar(2)
                ElseIf Ar(0).Equals("UARG") Then  'unstructured ARG from the start is an extra call with the name of the Process as the last field
                    ' UARG header lines have text in field 2 and are skipped.
                    If IsNumeric(Ar(2)) Then
                        ProcessNumber = CInt(Ar(2))
                        ' The limit of 5 keeps commas inside the command. "UARG,T1,123,java,-cp
                        ' a,b" gives t(3)="java" and t(4)="-cp a,b".
                        Dim t As String() = Split(line, ",", 5)  'radice does not have the TopSumProcess toggled so the name of the process is the last parameter  SunOS
                        ' A repeated PID replaces the type and command recorded earlier for it.
                        c_Process_Type(ProcessNumber) = t(3)
                        c_Process_Detail(ProcessNumber) = t(4)
                        Log("Info -- Process=" & CStr(ProcessNumber) & " info=" & t(3) & " detail=" & t(4))
                    End If
                ElseIf Ar(0).Equals("TOP") Then  'radice has the TopSumProcess toggled on so the name of the process 2 lines before in here
                    If IsNumeric(Ar(1)) Then
                        ProcessNumber = CInt(Ar(1))
                        ' A TOP line for a PID with no earlier UARG is recorded under "Unknown".
                        If Not c_Process_Type.TryGetValue(ProcessNumber, ProcessName) Then ProcessName = "Unknown"
                        ' The PID is zero-padded, so 1234 becomes "0001234". CPU is formatted so
                        ' that 5.5 becomes "005.50"; the value is parsed with the invariant culture.
                        c_Batch.bt_Events.AddEvent(BeginDate, ProcessName, 1, Format(ProcessNumber, "0000000"), "mem", Ar(6), File)
                        c_Batch.bt_Events.AddEvent(BeginDate, ProcessName, 1, Format(ProcessNumber, "0000000"), "cpu", Format(Single.Parse(Ar(3), Globalization.CultureInfo.InvariantCulture), "000.00"), File)
                    End If
                End If
            Next
        Catch ex As Exception
            Log("clsNMON.Process", ex, "")
        End Try
        ' TotalLines is added to, never reset, so a reused File object returns a running total.
        Return File.TotalLines
    End Function
    Public Sub CompleteBatch()
        DataTables.DoDisplays(DataTables.GetTableDefinition(dbTable.NMonProcessNames), GetDTforProcessNames)
        ' Only PIDs seen in UARG lines get graphs; PIDs seen only in TOP lines are not graphed.
        Dim keys As Integer() = c_Process_Detail.Keys.ToArray
        Array.Sort(keys) 'ordered from lowest to highest so lowest numbered Pids appear first in graphs
        For Each Pid In keys
            Dim DetailName As String = c_Process_Detail(Pid)
            Dim name As String = PName(DetailName, Pid)
            Dim Desc = c_Process_Type(Pid) & " " & name
            MakeGraph(Pid.ToString, Pid, "cpu", "CPU %", Desc, "CPU" & Pid)
            MakeGraph(Pid.ToString, Pid, "mem", "Memory Bytes", Desc, "MEM" & Pid)
        Next
    End Sub
    ''' <summary>
    ''' Make a Graph and add it to the tabs collection
    ''' </summary>
    ''' <param name="Name">The Datatable Name for the Graph data</param>
    ''' <param name="Pid">The Process ID for the Graph data</param>
    ''' <param name="Type">The Type of data (cpu, mem etc) for the graph</param>
    ''' <param name="YAxis">The Name of the YAxis in the Graph</param>
    ''' <param name="Title">The First part of the Title for the Graph.  Only one line</param>
    ''' <param name="GraphTitle">The Title to use for the Graph. (only one line)</param>
    ''' <remarks></remarks>
    Public Sub MakeGraph(ByVal Name As String, ByVal Pid As Integer, ByVal Type As String, ByVal YAxis As String, ByVal Title As String, ByVal GraphTitle As String)
        Dim dt = DataTables.InitDT(Name, "Idx,A|Date,D,20,10|Count,F,,10")
        For Each Row As DataRow In c_Batch.bt_Events.GetDT.Rows
            ' Only the nmon rows hold a process id; other logs opened with it share the table.
            If Row(clsEvents.Evt_FileType).ToString <> FileType.NMON.ToString Then Continue For
            Dim iPid As Integer = CInt(Row(6))
            ' Equals is ordinal even under Option Compare Text, so Type must match the stored text
            ' exactly.
            If iPid = Pid AndAlso Row(7).Equals(Type) Then
                dt.Rows.Add(0, Row(1), Row(8))
            End If
        Next
        modGraph.MakeGraph(dt, Name, frmMain.tabControl, YAxis, Title, GraphTitle)
    End Sub
    ''' <summary>
    ''' convert the Pid, Type, Detail dictionaries into a DataTable so it can be displayed
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDTforProcessNames() As DataTable
        Dim dt As DataTable = DataTables.InitDT(dbTable.NMonProcessNames)
        For Each Pid In c_Process_Type.Keys
            Dim sType = c_Process_Type(Pid)
            Dim sdetail = c_Process_Detail(Pid)
            dt.Rows.Add(0, Pid, sType, sdetail)
        Next
        Return dt
    End Function
    ''' <summary>
    ''' find a suitable name for a specific process 
    ''' </summary>
    ''' <param name="s">Detail of the process</param>
    ''' <param name="pid">Process Id</param>
    ''' <returns>very short name</returns>
    ''' <remarks></remarks>
    Public Function PName(ByVal s As String, ByVal pid As Integer) As String
        ' Checks run in order and the first match wins. String.Contains is case-sensitive
        ' regardless of Option Compare Text.
        If s.Contains("symphonia-daemon-current") Then : Return "Symphonia-daemon"
        ElseIf s.Contains("tomcat/bin/bootstrap.jar") Then : Return "Tomcat"
        ElseIf s.Contains("solid") Then : Return "Solid"
        ElseIf s.Contains("symphonia-frameworklauncher-current.jar") Then : Return "Framework-launcher"
        ElseIf s.Contains("symphonia-repository-current.jar") Then : Return "symphonia-repository"
        ElseIf s.Contains("gclogs/verbosegc_wfti") Then : Return "Web-Client_" & CStr(pid)
        ElseIf s.Contains("sshd: root@pts/0") Then : Return "sshd_0"
        ElseIf s.Contains("kjournald") Then : Return "Journal"
        ElseIf s.Contains("symphonia-activemqwrapper-current.jar") Then : Return "Wrapper"
        ElseIf s.Contains("scsi_wq_5") Then : Return "wq_5"
        ElseIf s.Contains("scsi_wq_6") Then : Return "wq_6"
        ElseIf s.Contains("pdflush") Then : Return "pdflush"
        ElseIf s.Contains("HiPathCA/lib/ca-launcher.jar") Then : Return "ca-launcher"
        ElseIf s.Contains("sshd: root@pts/1") Then : Return "sshd_1"
        ElseIf s.Contains("licenses/clm/ApacheTomcat/bin/bootstrap.jar") Then : Return "Tomcat-Licenses"
        End If
        ' Logged on every call that fails to match, not once per process.
        Log("Info -- Could not find name of process --> " & s)
        Return "Unknown_" & CStr(pid)
    End Function

End Class
