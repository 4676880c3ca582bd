Imports System.Data.SQLite
Imports System.Reflection
Imports Svc = TMFileAgentService

''' <summary>
''' A sandbox install of the file agent: registry ConfigPath, Config\schemas.conf naming one SQLite
''' site, the site's config.ini, a data folder, a phone inbox and the queue. Start runs the
''' service's own OnStart in this process; its 30 s timer then ticks every 200 ms.
''' </summary>
Public Class Agent
    Implements IDisposable

    Public ReadOnly Box As New Sandbox()
    Public ReadOnly Data As String
    Public ReadOnly Inbox As String
    Public ReadOnly Queue As String
    Private service As Svc.TMFileAgentService

    Public Sub New(Optional ByVal siteName As String = "site1")
        Dim cfg As String = Box.Folder("cfg")
        Box.Reg("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", cfg)
        Queue = Box.Folder("cfg", "Queue")
        Data = Box.Folder("data")
        Inbox = Box.Folder("in", "ph")
        Box.WriteFile("cfg/Config/schemas.conf", siteName & "|" & Path.Combine(Box.Root, "site") & vbCrLf)
        Box.WriteFile("site/config.ini", String.Join(vbCrLf, "DBName=site1", "DBType=SQLite", "DataDir=" & Data,
                                                     "AuxPhoneDirectory=" & Inbox, "DBConfigPath=" & Path.Combine(Box.Root, "db"),
                                                     "DBPartition=1", "CleanDaysinRear=10"))
    End Sub

    ''' <summary>yyyyMMddHHmmss for a time some days back, as device file names carry it.</summary>
    Public Shared Function Stamp(ByVal daysBack As Integer) As String
        Return Format(Today.AddDays(-daysBack).AddHours(10), "yyyyMMddHHmmss")
    End Function

    Public Shared Function DayFolder(ByVal daysBack As Integer) As String
        Return Format(Today.AddDays(-daysBack), "yyyy_MM_dd")
    End Function

    Public Function Incoming(ByVal name As String) As String
        Return Box.WriteFile(Path.Combine("in", "ph", name), "data of " & name)
    End Function

    Public Sub Start()
        ' The service writes its log beside its program; here that is the sandbox.
        Svc.modData.AppPath = Box.Root & Path.DirectorySeparatorChar
        service = New Svc.TMFileAgentService()
        service.GetType().GetMethod("OnStart", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, {New String() {}})
        Assert.True(App.WaitUntil(Function() Log.Contains("Started Ixlaria File Agent service"), 30000), Log)
        Timer.Interval = 200
    End Sub

    Private ReadOnly Property Timer As Timers.Timer
        Get
            Return CType(service.GetType().GetProperty("Timer1", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(service), Timers.Timer)
        End Get
    End Property

    Public ReadOnly Property Log As String
        Get
            Return App.ReadShared(Path.Combine(Box.Root, "TMFileAgentService.log"))
        End Get
    End Property

    ''' <summary>Waits for n more runs of the site to complete (the first run is the full pass).</summary>
    Public Sub WaitRuns(ByVal n As Integer)
        Dim done As Func(Of Integer) = Function() Split(Log, "Complete Site Batches for Site=").Length - 1
        Dim target As Integer = done() + n
        Assert.True(App.WaitUntil(Function() done() >= target, 60000), Log)
    End Sub

    ''' <summary>The rows of the site's Files table for a device, as column name to value.</summary>
    Public Function Rows(ByVal device As String, Optional ByVal where As String = "1=1") As List(Of Dictionary(Of String, Object))
        Dim result As New List(Of Dictionary(Of String, Object))
        Using c As New SQLiteConnection("Data Source=" & Path.Combine(Box.Root, "db", "site1", "site1_" & device & "_Files.db3"))
            c.Open()
            Using cmd As New SQLiteCommand("select * from Files where " & where & " order by File", c), r = cmd.ExecuteReader()
                While r.Read()
                    Dim row As New Dictionary(Of String, Object)
                    For i As Integer = 0 To r.FieldCount - 1
                        row(r.GetName(i)) = r.GetValue(i)
                    Next
                    result.Add(row)
                End While
            End Using
        End Using
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If service IsNot Nothing Then
            ' In a service process OnStop is followed by the end of the process; here the timer is
            ' ended first so that no later tick reaches the next test's sites.
            Timer.Dispose()
            service.GetType().GetMethod("OnStop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, Nothing)
        End If
        Box.Dispose()
    End Sub
End Class
