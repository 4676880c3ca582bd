' Builds Rapid Stat tables that summarise every configured site. Start reads each site's
' config.ini into a Site record, builds a column spec string from the site names, creates the four
' table classes (status, DB table counts, options, program status), then runs Update, which fills
' each table and writes it to CSV. c_Active stops a second Start from overlapping a run in
' progress. clsLogAnalysis loads a site log as raw bytes and derives first and last times, the
' last line and counts of error and exception markers. Option Compare Text makes every "=" string
' comparison here case-insensitive, including the "Unknown" check in Update.
Option Compare Text
Option Explicit On
Imports System.IO
Public Class clsRapidStat
    Private P_Status As clsRapidStat_Status
    Private P_DBTables As clsRapidStat_DBTables
    Private P_Options As clsRapidStat_Options
    Private P_ProgStatus As clsRapidStat_ProgStatus
    ''' <summary>
    ''' One record per site found by Start. Name is the column key in every table, and OptionsHT
    ''' holds the parsed config.ini values, or Nothing when that file is missing.
    ''' </summary>
    Public Class Site
        Friend Name As String = ""
        Friend DB_OK As Boolean = False
        Friend LogFile As String = ""
        Friend OptionFile As String = ""
        Friend OptionsHT As clsBatch.clsBatchOptions
    End Class
    ''' <summary>
    ''' Refilled by each Start through AddInstance, then read by Update and the table classes.
    ''' </summary>
    Private c_Sites As New List(Of Site)
    Private c_Control As String
    Private c_dbControl As String
    Private c_Active As Boolean = False
    Private c_Directory As String
    Private c_DoDataBase As Boolean
    Private c_Tabc As TabControl
    Public Sub New(ByVal Tabc As TabControl)
        c_Tabc = Tabc
    End Sub
    ''' <summary>
    ''' Refuses to run while c_Active is set, so overlapping calls return after logging instead of
    ''' interleaving table writes.
    ''' </summary>
    Public Sub Start(ByVal DODataBase As Boolean)
        If c_Active Then
            Log("Can not start Rapid Stat because a previous instance is running")
            Exit Sub
        End If
        c_DoDataBase = DODataBase
        c_Active = True
        Log("Start Rapid Stat Function DoDataBase=" & c_DoDataBase.ToString)
        c_Sites.Clear()
        Sites.RefreshSites(False)
        Dim sn As String

        For Each sn In Sites.GetSitesNames
            AddInstance(Sites.GetSite(sn))
        Next
        ' Column specs are joined by "|" and each one lists a column name, a type letter and a
        ' number. With sites A and B, c_Control ends as "Name,S,,30|A,S,,40|B,S,,40".
        c_Control = "Name,S,,30|"
        c_dbControl = c_Control
        For Each ns As Site In c_Sites
            ' Sites named "Unknown" still get a column here; Update skips them later, so those
            ' columns stay blank.
            If ns.Name.Equals("") Then Continue For
            c_Control &= ns.Name & ",S,,40|"
            ' CDR and SIPContext are excluded in every device loop in this file, so no column,
            ' query or row is ever made for them.
            For Each DT As DevType In DeviceList
                Select Case DT
                    Case DevType.CDR, DevType.SIPContext
                    Case Else
                        c_dbControl &= ns.Name & "_" & DT.ToString & ",S,,40|"
                End Select
            Next
        Next
        ' Every spec above is appended with a trailing "|", and RemoveLast is applied once to each
        ' string after both loops finish.
        c_Control = RemoveLast(c_Control)
        c_dbControl = RemoveLast(c_dbControl)
        ' Table objects are built only when Nothing, so later Starts reuse them and their columns.
        ' Clear must run before a Start that needs columns for a changed site list.
        If P_Status Is Nothing Then
            P_Status = New clsRapidStat_Status(c_Control, c_Tabc)
        End If
        If P_DBTables Is Nothing Then
            P_DBTables = New clsRapidStat_DBTables(c_dbControl.Replace(",40,S", ",40,I"), c_Tabc)
        End If
        If P_Options Is Nothing Then
            P_Options = New clsRapidStat_Options(c_Control, c_Tabc)
        End If
        If P_ProgStatus Is Nothing Then
            P_ProgStatus = New clsRapidStat_ProgStatus(c_Control, c_Tabc)
        End If
        'update tables
        Try
            Update(c_DoDataBase)
            Log("Rapid Stat Complete")
        Finally
            c_Active = False
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the four tabs and drops the table objects, forcing the next Start to rebuild them
    ''' with fresh columns.
    ''' </summary>
    Public Sub Clear()

        Tabs.DeleteTab(RapidStatTables.Status.ToString)
        Tabs.DeleteTab(RapidStatTables.DB_Table.ToString)
        Tabs.DeleteTab(RapidStatTables.Program_Status.ToString)
        Tabs.DeleteTab(RapidStatTables.Options.ToString)
        P_Status = Nothing
        P_DBTables = Nothing
        P_Options = Nothing
        P_ProgStatus = Nothing
    End Sub

    ''' <summary>
    ''' Turns one clsSite into a Site record. The long spec string defines which options InitOptions
    ''' reads from config.ini, along with their labels and defaults.
    ''' </summary>
    Public Sub AddInstance(ByVal Site As clsSite)
        Dim ns As New Site
        Dim s As String = Site.SiteDirectory & "config.ini"
        If File.Exists(s) Then
            ns.OptionFile = s
            Dim Optitem As New clsBatch.clsBatchOptions("Combo,Profile,Site,Default|Space,,|Text,IP,IP Address DB|Text," &
                "UserName,User Name|Text,Password,Password|Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|" &
                "TextBrowse,DataDIR,8K RTT Dir|TextBrowse,AuxRGDirectory,RG's CAP Dir|" &
                "TextBrowse,AuxPhoneDirectory,Phone's CAP Dir|TextBrowse,OSSDirectory,SBC Dir|TextBrowse,OBDirectory,Open Branch Dir|TextBrowse,CDRDirectory,CDR Dir|" &
                "Text,SIPRegExp,SIP Log SIP Msgs Matching|" &
                "Text,DBConfigPath,SQLite DB Path|Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|" &
                "Number,DaysinRear,Days in Rear,10|Number,FilesEachCycle,Files Each Cycle,200|Number,CleanDaysinRear,Clean Days in Rear,10|" &
                "Number,MinNumberofFiles,Min Number of Files,1|Check,MakeCapandEventFiles,,Make CAP and Event File|" &
                "Check,AgeRTTFiles,,Age RTT Files|" &
                "Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|" &
                "Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|" &
                "Check,Opt_Save_Info_Messages,,Save Info Messages,1|" &
                "Check,Opt_Save_Options,,Save Options Messages,1|" &
                "Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|" &
                "Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|" &
                "Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|" &
                "Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|" &
                "Number,DBPartition,Database Mode,0|" &
                "Number,VacuumDataBase,Vacuum Database,0|" &
                "Number,LegacyMode,Legacy Mode,0|" &
                "Number,RAMDriveUsage,Use RAM Drive,0|" &
                "Number,Opt_BelvabexTest,Options - Testing,0")
            Optitem.InitOptions(s, False, True, Site.c_isRAMDrive)
            ns.OptionsHT = Optitem
            ' Commas are replaced because Name is placed inside the comma-separated column spec: a
            ' dbname of "x,y" becomes "x_y". An empty dbname or a missing config.ini gives
            ' "Unknown", which Update skips.
            If Not ns.OptionsHT.Opt("dbname").Equals("") Then
                ns.Name = ns.OptionsHT.Opt("dbname").Replace(",", "_")
            Else
                ns.Name = "Unknown"
            End If
        Else
            ns.Name = "Unknown"
        End If
        lg.LogDebug("JQX Add Instance site=" & Site.SiteName & " file=" & s & " name=" & ns.Name)
        Dim F As String = Site.Logger.FileName
        ' LogFile stays "" when the logger file does not exist. clsLogAnalysis then loads nothing
        ' and its values fall back to defaults.
        If System.IO.File.Exists(F) Then
            ns.LogFile = F
        End If

        c_Sites.Add(ns)
    End Sub
    Public Sub Timer()
    End Sub
    Public Sub LogColorization()
    End Sub
    ''' <summary>
    ''' Requires Start to have created all four table objects first. Program status is refreshed
    ''' once, and then each known site fills status, optional DB data and options in that order.
    ''' After that, every table and the "Site Status" grid are exported to CSV files under AppPath.
    ''' </summary>
    Public Sub Update(DoDataBase As Boolean)
        P_ProgStatus.Update()
        For Each ns As Site In c_Sites
            If ns.Name = "Unknown" Then Continue For
            P_Status.Update(ns)
            If DoDataBase Then
                P_Status.UpdateDB(ns)

                P_DBTables.Update(ns)

            End If
            P_Options.Update(ns)
        Next
        DTtoCSV(P_Status.DT, AppPath & "RapidStat_Status_" & AppName & ".csv")
        DTtoCSV(P_DBTables.DT, AppPath & "RapidStat_DBSizes_" & AppName & ".csv")
        DTtoCSV(P_Options.DT, AppPath & "RapidStat_Options_" & AppName & ".csv")
        DTtoCSV(P_ProgStatus.DT, AppPath & "RapidStat_ProgStatus_" & AppName & ".csv")
        Dim DT As DataTable = Tabs.GetDgv("Site Status").DataSource
        DTtoCSV(DT, AppPath & "RapidStat_SiteStatus_" & AppName & ".csv")
    End Sub
    Public Sub UpdateDBTBL(ByVal Site As Object)
        P_DBTables.Update(Site)
    End Sub

End Class
''' <summary>
''' Holds one row per site-and-device key (for example "A_&lt;device&gt;") and one column per
''' RowType. Update fills the rows from the log, and UpdateDB fills them from the database.
''' </summary>
Class clsRapidStat_Status

    Private c_dgv As DataGridView
    Private c_dt As New DataTable
    Friend Enum RowType
        Program_Status
        DB_Status
        DB_Name
        Log_Time_Low
        Log_Time_High
        Log_Last_Line
        Exceptions
        Errors
        DB_Date_Low
        DB_Date_High
    End Enum
    Public Sub New(ByVal Control As String, tabc As TabControl)

        ' The Control argument is overwritten, so this table's columns come only from RowType and
        ' never from the site list.
        Control = "Instance,S,,30|"
        For Each Rt As RowType In [Enum].GetValues(GetType(RowType))
            Control &= Rt.ToString & ",S,,40|"
        Next
        Control = RemoveLast(Control)
        c_dt = DataTables.InitDT("Status", Control)

        DataTables.InitDGV("Status", Control, Tabs.SetupTab(RapidStatTables.Status.ToString), c_dt, "", "Asc")

    End Sub
    Public Function DT() As DataTable
        Return c_dt
    End Function
    ''' <summary>
    ''' Opens each device database for the site and writes only DB_Status, DB_Name and the date
    ''' bounds. Upd is False for every other RowType, so values written by Update are kept.
    ''' </summary>
    Public Sub UpdateDB(ByVal Inst As clsRapidStat.Site)


        Dim RT As RowType
        Dim s As String = ""
        Dim DB As modDataBase.DataBase = Nothing
        For Each DvT As DevType In DeviceList
            Select Case DvT
                Case DevType.CDR, DevType.SIPContext
                Case Else
                    Try
                        Dim OK As Boolean = False
                        DB = GetDB("RapidStat_Status", Inst.OptionsHT, DvT)
                        If DB.OpenDB(Inst.OptionsHT, DvT, False, Date.Today) Then OK = True
                        Log("Open DB=" & DB.DBName & IIf(OK, " Success", " Failure").ToString)
                        ' RT is declared outside the loop so the Catch can report which row was
                        ' being built when an error was thrown.
                        For Each RT In [Enum].GetValues(GetType(RowType))
                            Dim Upd As Boolean = True
                            Select Case RT
                                Case RowType.DB_Status
                                    If OK Then
                                        s = "OK"
                                    Else
                                        s = "Bad"
                                    End If
                                Case RowType.DB_Name
                                    s = DB.DBName
                                Case RowType.DB_Date_High
                                    If OK Then s = Format(GetHighDate(DB, DvT), "MM-dd HH:mm:ss") Else s = ""
                                Case RowType.DB_Date_Low
                                    If OK Then s = Format(GetLowDate(DB, DvT), "MM-dd HH:mm:ss") Else s = ""
                                Case Else
                                    Upd = False
                            End Select
                            If Upd Then UpDateDT(c_dt, Inst.Name & "_" & DvT.ToString, RT.ToString, s)
                        Next
                        ' Because this is set per device, Inst.DB_OK ends up holding the result
                        ' for the last device processed.
                        Inst.DB_OK = OK
                        DB.Close()
                    Catch ex As Exception
                        Log("clsRapidStat_Status.UpdateDB", ex, " row=" & RT.ToString)
                        If DB IsNot Nothing Then
                            DB.Close()
                        End If

                    End Try
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Fills the log-derived and program-status columns for each device row. A new clsLogAnalysis
    ''' reads the same log file again for every device, so all device rows for a site show the same
    ''' log values.
    ''' </summary>
    Public Sub Update(ByVal Inst As clsRapidStat.Site)
        Dim RT As RowType
        Dim s As String = ""
        Dim OK As Boolean = False

        For Each DvT As DevType In DeviceList
            Select Case DvT
                Case DevType.CDR, DevType.SIPContext
                Case Else
                    Try
                        Dim LogC As New clsLogAnalysis(Inst.LogFile)
                        For Each RT In [Enum].GetValues(GetType(RowType))
                            ' s is reset for each row so that a RowType with no Case, such as the
                            ' DB rows, writes "" rather than the previous row's value.
                            s = ""

                            Select Case RT
                                Case RowType.Program_Status
                                    ' The site is looked up by the dbname-derived name. When none
                                    ' matches, the process named "IXLARIA-" plus that name is
                                    ' checked instead.
                                    Dim S_Site As clsSite = Sites.GetSite(Inst.Name)
                                    If S_Site IsNot Nothing Then
                                        s = S_Site.StatusLine("Status").ToString
                                    Else
                                        s = "IXLARIA-" & Inst.Name
                                        If ProcessRunning(s) Then
                                            s = "Running"
                                        Else
                                            s = "Not Running"
                                        End If
                                    End If
                                Case RowType.Errors
                                    s = LogC.Errors.ToString
                                Case RowType.Exceptions
                                    s = LogC.Exceptions.ToString
                                Case RowType.Log_Time_High
                                    s = Format(LogC.Last_Time, "MM-dd HH:mm:ss")
                                Case RowType.Log_Time_Low
                                    s = Format(LogC.Start_Time, "MM-dd HH:mm:ss")
                                Case RowType.Log_Last_Line

                                    s = LogC.Last_Line
                            End Select
                            UpDateDT(c_dt, Inst.Name & "_" & DvT.ToString, RT.ToString, s)
                        Next
                    Catch ex As Exception
                        Log("clsRapidStat_Status.Update", ex, " row=" & RT.ToString & " s=" & s)
                    End Try

            End Select
        Next
    End Sub
    ''' <summary>
    ''' Scans every process and compares names with "=", which Option Compare Text makes
    ''' case-insensitive. Any exception gives False.
    ''' </summary>
    Public Function ProcessRunningAll(ByVal Name As String) As Boolean
        Dim AllProcesses() As Process = Process.GetProcesses()
        Try
            If AllProcesses Is Nothing Then Return False
            For Each theprocess As Process In AllProcesses
                If theprocess.ProcessName = Name Then Return True
            Next

        Catch ex As Exception
            Log("ProcessRunning", ex)
            Return False
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Asks only for processes with the exact name. A non-zero Length converts to True in the If,
    ''' so any match reports the process as running.
    ''' </summary>
    Public Function ProcessRunning(ByVal Name As String) As Boolean
        Try
            Dim AllProcesses As Process() = Process.GetProcessesByName(Name)
            If AllProcesses Is Nothing Then Return False
            If AllProcesses.Length Then Return True
            Return False
        Catch ex As Exception
            Log("ProcessRunning", ex)
            Return False
        End Try
        Return False
    End Function
End Class
''' <summary>
''' Holds one row per option name and one column per site. The constructor seeds the common option
''' rows so they appear in a fixed order at the top.
''' </summary>
Class clsRapidStat_Options
    Private c_dgv As DataGridView
    Private c_dt As New DataTable
    Public Sub New(ByVal Control As String, tabc As TabControl)
        c_dt = DataTables.InitDT("Options", Control)

        DataTables.InitDGV("Options", Control, Tabs.SetupTab(RapidStatTables.Options.ToString), c_dt, "", "Asc")
        For Each S As String In ("Server|DBType|IP|DBName|Username|DataDir|DaysinRear|CleanDaysinRear|FilesEachCycle|MinNumberofFiles|MakeCapandEventFiles|AgeRTT|AgeRTTFiles|AuxRGDirectory|AuxPhoneDirectory|OBDirectory").Split("|")
            c_dt.Rows.Add(S)
        Next
    End Sub
    Public Sub Update(ByVal Inst As clsRapidStat.Site)
        If Inst.OptionsHT Is Nothing Then Exit Sub
        For Each S As String In Inst.OptionsHT.GetDictonary.Keys
            ' Every key from the site's option dictionary is written, trimmed, into that site's
            ' column.
            UpDateDT(c_dt, S, Inst.Name, Inst.OptionsHT.Opt(S).Trim)
        Next
    End Sub
    Public Function DT() As DataTable
        Return c_dt
    End Function
End Class

''' <summary>
''' Counts rows in each known database table, with one row per table name and one column per
''' site-device pair.
''' </summary>
Class clsRapidStat_DBTables
    Private c_dgv As DataGridView
    Private c_Inst As clsRapidStat.Site
    Private c_Control As String
    Private c_Thread As Threading.Thread
    Private c_dt As New DataTable
    Public Sub New(ByVal Control As String, tabc As TabControl)
        c_Control = Control.Replace("S,,4", "I,,4")
        c_dt = DataTables.InitDT("Tables", c_Control)
        DataTables.InitDGV("Tables", c_Control, Tabs.SetupTab(RapidStatTables.DB_Table.ToString), c_dt, "", "Asc")

    End Sub
    ''' <summary>
    ''' c_Inst is the shared state that UpdateThread reads, so it is set before UpdateThread runs
    ''' here on the calling thread.
    ''' </summary>
    Public Sub Update(ByVal Inst As clsRapidStat.Site)
        c_Inst = Inst
        UpdateThread()
        c_Thread = New Threading.Thread(AddressOf UpdateThread)

    End Sub
    Public Sub UpdateThread()
        Dim Tables As List(Of String)
        Dim DB As DataBase = Nothing
        For Each DT As DevType In DeviceList
            Select Case DT
                Case DevType.CDR, DevType.SIPContext
                Case Else
                    Try
                        DB = GetDB("RapidStat", c_Inst.OptionsHT, DT)
                        ' A failed open, an empty table list or a negative count leaves the whole
                        ' method, so the remaining devices for this site are skipped.
                        If Not DB.OpenDB(c_Inst.OptionsHT, DT, False, Date.Today) Then
                            Exit Sub
                        End If
                        c_Inst.DB_OK = True
                        Tables = DB.GetTables
                        If Tables.Count <= 0 Then
                            Log("No Tables in Data Base for " & c_Inst.Name)
                            DB.Close()

                            Exit Sub
                        End If
                        ' Names are lowercased because List.Contains uses exact matching and is
                        ' not affected by Option Compare Text. Both sides are lowered before the
                        ' comparison.
                        For I As Integer = 0 To Tables.Count - 1
                            Tables(I) = Tables(I).ToLower
                        Next
                        For Each T As String In DataTables.GetDBTable()
                            If Not Tables.Contains(T.ToLower) Then
                                Continue For
                            End If


                            Dim VAL As Integer = DB.Count(T)
                            If VAL < 0 Then
                                DB.Close()
                                Exit Sub
                            End If
                            SyncLock DB
                                UpDateDT(c_dt, T, c_Inst.Name & "_" & DT.ToString, VAL)
                            End SyncLock
                        Next
                        DB.Close()
                    Catch ex As Exception
                        Log("clsRapidStat_DBTables.Update", ex, "Name=" & c_Inst.Name)
                        If DB IsNot Nothing Then DB.Close()

                    End Try
            End Select
        Next
    End Sub
    Public Function DT() As DataTable
        Return c_dt
    End Function

End Class

''' <summary>
''' c_ar holds the whole log file as bytes. It is Nothing when no file was read, and every reader
''' returns a default in that case.
''' </summary>
Class clsLogAnalysis
    Private c_ar() As Byte
    Private b_crlf() As Byte = StrToByte(vbCrLf)
    Public Sub New(ByVal LogFile As String)
        Update(LogFile)
    End Sub
    Public Sub Update(ByVal FileName As String)
        ' An empty name leaves c_ar unchanged. For a new instance it stays Nothing.
        If FileName.Equals("") Then Exit Sub
        Dim PT As New clsProgramTimer("ReadLog -> " & FileName & " len=" & Math.Round(FileLen(FileName) / 1000000, 2).ToString & " mb")
        Try
            c_ar = File.ReadAllBytes(FileName)
        Catch
            c_ar = Nothing
        End Try
        PT.Finished()
    End Sub
    ''' <summary>
    ''' Reads the first 18 bytes as a time stamp. Files of 20 bytes or fewer return the sentinel
    ''' date instead.
    ''' </summary>
    Public Function Start_Time() As Date
        If c_ar Is Nothing Then Return #1/1/1980#
        If c_ar.Length <= 20 Then Return #1/1/1980#
        Return LogTimetoDate(BytetoStr(c_ar, 0, 18))

    End Function
    Public Function Last_Time() As Date
        If c_ar Is Nothing Then Return #1/1/1980#
        ' The scan starts 4 bytes before the end so the trailing line break is passed over and the
        ' last full line's start is found. If there is no LF, Start becomes -1 and reading begins
        ' at byte 0.
        Dim Start As Integer = c_ar.Length - 4
        Do While Start >= 0
            If c_ar(Start) = 10 Then
                Exit Do
            End If
            Start -= 1
        Loop
        Return LogTimetoDate(BytetoStr(c_ar, Start + 1, 18))

    End Function
    ''' <summary>
    ''' Uses the same backward scan as Last_Time, then skips 23 bytes after the LF and drops the
    ''' final 2. With an LF at index 100 in a 200-byte file, this returns bytes 124 through 197.
    ''' </summary>
    Public Function Last_Line() As String
        If c_ar Is Nothing Then Return ""
        Dim Start As Integer = c_ar.Length - 4
        Do While Start >= 0
            If c_ar(Start) = 10 Then
                Exit Do
            End If
            Start -= 1
        Loop
        Return (BytetoStr(c_ar, Start + 24, c_ar.Length - Start - 26))
    End Function
    Public Function Errors() As Integer
        Return NumberofStrings(StrToByte("Error -- "))
    End Function
    Public Function Exceptions() As Integer
        Return NumberofStrings(StrToByte("-- Exception --"))
    End Function
    ''' <summary>
    ''' Walks the log line by line and collects lines containing "Error --" when Errors is True.
    ''' When GapSeconds is above 0, it also collects each pair of lines whose time stamps are
    ''' further apart than GapSeconds. Errors are written to FileName first, replacing its contents,
    ''' and gaps are appended after them. Returns False if anything throws.
    ''' </summary>
    Public Function AnalyzeLog(ByVal FileName As String, Errors As Boolean, GapSeconds As Double) As Boolean
        Dim LastDateTime As Date = #1/1/1980#
        Dim LineTime As Date
        Dim LastBytes As Integer = 0
        Dim StartBytes As Integer = 0
        Dim LastLine As String = ""
        Dim s3 As New System.Text.StringBuilder
        Dim s As New System.Text.StringBuilder
        Try
Top:
            Dim LineStr As String = BytetoLine(c_ar, LastBytes)
            If Errors And LineStr.Contains("Error --") Then
                s.AppendLine("------------ Error ------------------")
                s.AppendLine(LineStr)
                s.AppendLine("")
            End If
            If GapSeconds > 0 Then
                If LineStr.Length > 20 Then
                    Try
                        ' A fixed year is prefixed because log lines carry none; only differences
                        ' between line times are used. The four characters from index 15 are
                        ' divided by 10, so "1234" adds 123.4 ms. If parsing fails, LineTime keeps
                        ' the previous line's value.
                        Dim Str As String = "2009" & "-" & LineStr.Substring(0, 6) & LineStr.Substring(5, 9)
                        Dim MS As Double = toInt(LineStr.Substring(15, 4)) / 10
                        LineTime = CDate(Str).AddMilliseconds(MS)
                    Catch

                    End Try

                    If LastDateTime = #1/1/1980# Then
                        LastDateTime = LineTime
                    End If
                    Dim Span As Double = (LineTime - LastDateTime).TotalSeconds
                    If Span > GapSeconds AndAlso Not LineStr.Contains("-- Start") Then
                        s3.AppendLine("------------ " & Format(Span, "###0.00") & " Seconds ------------------")
                        s3.AppendLine(LastLine)
                        s3.AppendLine(LineStr)
                        s3.AppendLine("")

                    End If
                    LastDateTime = LineTime
                End If
                LastLine = LineStr
            End If
            ' The added 2 assumes each line ends with CRLF, so the next line starts right after
            ' it.
            LastBytes += LineStr.Length + 2
            If LastBytes < c_ar.Length Then
                GoTo Top
            End If
            File.WriteAllText(FileName, s.ToString)
            File.AppendAllText(FileName, s3.ToString)
            Return True
        Catch ex As Exception
            Log("SaveGaps", ex)
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Counts non-overlapping matches. After each hit, start moves past the match and Len shrinks
    ''' to the bytes left, so a log containing "Error -- " twice gives 2. A negative result from
    ''' FindStr ends the loop.
    ''' </summary>
    Public Function NumberofStrings(ByVal Search() As Byte) As Integer
        If c_ar Is Nothing Then Return 0

        Dim start As Integer = 0
        Dim ctStrings As Integer = 0
        Dim Len As Integer = c_ar.Length
        Do
            start = FindStr(c_ar, start, Len, Search)
            If start < 0 Then Exit Do

            ctStrings += 1
            start += Search.Length
            Len = c_ar.Length - start

        Loop
        Return ctStrings
    End Function
    ''' <summary>
    ''' Keeps the "MM-dd" and "HH:mm:ss" parts of an 18-character stamp and inserts the current
    ''' year: "03-15 12:34:56.789" becomes "03-15 yyyy 12:34:56". Text that does not parse returns
    ''' the sentinel date.
    ''' </summary>
    Public Function LogTimetoDate(ByVal s As String) As Date
        Try
            s = s.Substring(0, 5) & Format(Now, " yyyy ") & s.Substring(6, 8)
            Return CDate(s)
        Catch
            Return #1/1/1980#

        End Try
    End Function

End Class
