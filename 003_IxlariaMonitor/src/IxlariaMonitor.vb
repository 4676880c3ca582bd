Imports System.ServiceProcess
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' The "Ixlaria Monitor" service. At start it loads the settings and the contexts; then, at its
''' start and on the first tick of each new day, it runs the daily tasks for every system in
''' schemas.conf and restarts the File Agent.
''' </summary>
Public Class IxlariaMonitor
    Private workerThread As Thread
    Private running As Boolean = False
    ''' <summary>The day of the last daily tasks; NullDate until they first run.</summary>
    Private lastRun As Date = NullDate

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        running = True

        workerThread = New Thread(AddressOf Worker)
        workerThread.IsBackground = True
        workerThread.Start()
    End Sub

    Protected Overrides Sub OnStop()
        Log("INFO -- Stopping Ixlaria Monitor service...")
        running = False
        Timer1.Stop()
        If workerThread IsNot Nothing AndAlso workerThread.IsAlive Then
            workerThread.Join(2000)
        End If
        ' The RAM drive does not outlive the machine, so all of its databases go to disk.
        For Each sys As MonitoredSystem In Systems()
            If sys.UseRAM Then
                BackupDBFiles(sys.RAMDir, sys.DiskDir)
            End If
        Next
        syslogEvent("Ixlaria Monitor service stopped")
        Log("INFO -- Stopped Ixlaria Monitor service...")
    End Sub

    Private Sub Worker()
        Try
            InitializeVariables()
            MultiCTXSupport = multiIXLARIASupport()
            handleContextFile()
            Log("INFO -- Started Ixlaria Monitor service...")
            syslogEvent("Ixlaria Monitor service started")
            AddHandler Timer1.Elapsed, AddressOf Timer1_Tick
            ' The first daily tasks run now; the timer then looks for a new day.
            Timer1_Tick(Nothing, Nothing)
        Catch ex As Exception
            Log("Ixlaria Monitor-> Worker exception: " & ex.ToString)
        End Try
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs)
        Timer1.Stop()
        Try
            If lastRun <> Date.Today Then
                lastRun = Date.Today
                DailyTasks()
                Log("INFO -- Daily tasks done.")
            End If
        Catch ex As Exception
            Log("Ixlaria Monitor-> Timer exception: " & ex.ToString)
        End Try
        If running Then
            Timer1.Start()
        End If
    End Sub

    ''' <summary>
    ''' For each system: the next day's or week's databases, the settings backup, the RAM drive's
    ''' databases of past days to disk (telling the File Agent through the queue unless the system
    ''' is legacy), then the ageing of old databases; last, the File Agent is restarted.
    ''' </summary>
    Private Sub DailyTasks()
        For Each sys As MonitoredSystem In Systems()
            If sys.Mode = DBPartition.ByDayByDevice Or sys.Mode = DBPartition.ByWeekByDevice Then
                Dim dir As String = If(sys.UseRAM, sys.RAMDir, sys.DiskDir)
                CreateDirectory(dir)
                CreateDBs(dir, sys.Mode, sys.DBName)
            End If
            BackupSettings(sys.Name, BackupDirectory)
            If sys.UseRAM Then
                isLegacy = Regex.IsMatch(sys.Opt("LegacyMode"), "^(Yes|True|1)$", RegexOptions.IgnoreCase)
                If IO.Directory.Exists(sys.RAMDir) Then
                    For Each f As String In IO.Directory.GetFiles(sys.RAMDir, "*.db3")
                        BackupDBFile(f, sys.DiskDir, False, restartIXLARIA, Not isLegacy)
                    Next
                End If
                AgeRAMDBFiles(sys.RAMDir, IntOpt(sys.Opt("DaysinRear", "10")) + DaysinRearLoadingFactor)
            End If
            AgeDBFiles(sys.DiskDir, sys.Mode, IntOpt(sys.Opt("CleanDaysinRear", "10")), sys.Name)
        Next
        restartFileAgent()
    End Sub

    ''' <summary>One system of schemas.conf, with the key=value options of its config.ini.</summary>
    Private Class MonitoredSystem
        Public Name, DBName, DiskDir, RAMDir As String
        Public Mode As DBPartition
        Public UseRAM As Boolean
        Public Options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Function Opt(key As String, Optional [default] As String = "") As String
            If Options.ContainsKey(key) AndAlso Options(key) <> "" Then Return Options(key)
            Return [default]
        End Function
    End Class

    ''' <summary>
    ''' The systems of schemas.conf ("name|folder|...|RAM" lines; 1, true or yes in the fourth
    ''' field puts the system on the RAM drive) that have configDir\name\config.ini. Their
    ''' databases lie in DBConfigPath\DBName, on the RAM drive at the same path under its letter.
    ''' </summary>
    Private Function Systems() As List(Of MonitoredSystem)
        Dim list As New List(Of MonitoredSystem)
        If Not IO.File.Exists(configDir & "\" & schemaFile) Then Return list
        For Each line As String In IO.File.ReadAllLines(configDir & "\" & schemaFile)
            Dim fields() As String = Split(line, "|")
            If fields.Length < 2 Then Continue For
            Dim sys As New MonitoredSystem With {.Name = fields(0).Trim()}
            Dim ini As String = configDir & "\" & sys.Name & "\" & configFile
            If Not IO.File.Exists(ini) Then Continue For
            For Each l As String In IO.File.ReadAllLines(ini)
                Dim arrLine() As String = Split(l, "=")
                If arrLine.Length = 2 AndAlso Not sys.Options.ContainsKey(arrLine(0).Trim()) Then
                    sys.Options.Add(arrLine(0).Trim(), arrLine(1).Trim())
                End If
            Next
            sys.DBName = sys.Opt("DBName")
            sys.Mode = CType(IntOpt(sys.Opt("DBPartition", "0")), DBPartition)
            sys.DiskDir = sys.Opt("DBConfigPath") & "\" & sys.DBName
            sys.RAMDir = Regex.Replace(sys.DiskDir, "^[a-z]:", RAMDriveID & ":", RegexOptions.IgnoreCase)
            sys.UseRAM = RAMDriveSupport AndAlso RAMDriveID <> "" AndAlso fields.Length >= 4 AndAlso
                         Regex.IsMatch(fields(3).Trim(), "(1|true|yes)", RegexOptions.IgnoreCase)
            list.Add(sys)
        Next
        Return list
    End Function

End Class
