' Runs a service whose background thread loads global options, creates the logger, data tables and
' sites, then starts a timer. Every 30 seconds the timer refreshes the sites and archives the log.
' OnStop clears the shared running flag, stops the timer, stops the sites and waits for them, then
' waits up to two seconds for the worker thread.
Imports System
Imports System.ServiceProcess
Imports System.Threading

Public Class TMFileAgentService
    Private workerThread As Thread
    ''' <summary>
    ''' Read by the timer handler; once OnStop clears it, the timer is not restarted.
    ''' </summary>
    Private running As Boolean = False
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        running = True

        ' OnStart returns as soon as the thread starts; setup runs on the worker.
        workerThread = New Thread(AddressOf Worker)
        workerThread.IsBackground = True ' as a service this is not necessary but is good when running a worker thread by itself.
        workerThread.Start()
    End Sub

    Protected Overrides Sub OnStop()
        Log("INFO -- Stopping Ixlaria File Agent service...")
        running = False
        Timer1.Stop()
        If Sites IsNot Nothing Then
            Sites.StopAllSites()
            Sites.WaitforAllComplete()
        End If

        If workerThread IsNot Nothing AndAlso workerThread.IsAlive Then
            workerThread.Join(2000) ' give the thread 2 seconds to stop
        End If
        Log("INFO -- Stopped Ixlaria File Agent service....")
    End Sub

    Private Sub Worker()
        Try
            GetGlobalOptions()
            ' The interval is in milliseconds, so 30000 gives one refresh every 30 seconds.
            Timer1.Interval = 30000.0R
            lg = New clsLogger(AppPath + AppName + ".log")
            DataTables = New clsDataTables
            Sites = New clsSites

            Log("INFO -- Starting Ixlaria File Agent service...")
            AddHandler Timer1.Elapsed, AddressOf Timer1_Tick
            Timer1.Enabled = True
            Timer1.Start()

            Log("INFO -- Started Ixlaria File Agent service...")

        Catch ex As Exception
            Call Log("Ixlaria File Agent-> Worker exception: " + ex.Message())
            Me.Stop()
        End Try
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Stopping the timer while work runs keeps ticks from overlapping. Finally restarts it
        ' even if the refresh throws, unless the service is stopping.
        Timer1.Stop()
        Try
            Sites.RefreshSites()
            lg.ArchiveLog(AppPath + AppName + ".log")
        Finally
            If running Then Timer1.Start()
        End Try
    End Sub

End Class
