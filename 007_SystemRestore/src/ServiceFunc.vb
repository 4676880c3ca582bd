' Stops and starts the two Ixlaria services around the restore through ServiceController, logging
' each step. stopFENNOTIXServices and startFENNOTIXServices call the single-service helpers and
' then block in wait for ten seconds while pumping Windows Forms messages. Only the stop path
' re-checks the outcome afterwards, through serviceIsStopped.
Imports System.Threading
Imports System.Windows.Forms
Imports System.ServiceProcess
Imports System.Diagnostics
Module ServiceFunc

    Function startService(ByVal servicename As String) As Boolean
        Dim s As ServiceController
        Try

            Log("Starting " + servicename + " Services...")

            ' Constructing the controller does not touch the service. The first Status read raises
            ' InvalidOperationException for a name that does not exist, and Start raises the same
            ' type when it cannot start the service, so both cases land in the first Catch.
            s = New ServiceController(servicename)
            s.Refresh()

            If (s.Status <> ServiceControllerStatus.Running) Then
                s.Start()
                ' Polls until the service leaves StartPending, so a failed start is noticed.
                s.Refresh()
                Do While s.Status = ServiceControllerStatus.StartPending
                    Thread.Sleep(250)
                    s.Refresh()
                Loop
                If s.Status <> ServiceControllerStatus.Running Then
                    Log("Warning:  Unable to start service " & servicename)
                    Return False
                End If
            End If
            ' Refresh status
            s.Refresh()

        Catch ex As System.InvalidOperationException
            Log("Info: Service " & servicename & " does not exist.")
            Return False
        Catch ex As Exception
            Log("Warning:  Unable to start service " & servicename)
            Return False
        End Try

        ' Status is logged as its enum number, for example 4 for Running or 1 for Stopped.
        Log("Info: " & servicename + " Services... " & CInt(s.Status))
        Return True
    End Function

    Function stopService(ByVal servicename As String) As Boolean
        Dim s As ServiceController
        Try
            Log("Stopping " + servicename + " Services...")

            s = New ServiceController(servicename)
            s.Refresh()

            ' A service that is already stopping is left alone without waiting, so the logged
            ' status may be 3 (StopPending).
            If (Not (s.Status = ServiceControllerStatus.Stopped) And (Not (s.Status = ServiceControllerStatus.StopPending))) Then
                s.Stop()
                ' WaitForStatus without a timeout blocks until the service reports Stopped.
                s.WaitForStatus(ServiceControllerStatus.Stopped)
            End If
            ' Refresh status
            s.Refresh()
        Catch ex As System.InvalidOperationException
            Log("Info: Service " & servicename & " does not exist.")
            Return False
        Catch ex As Exception
            Log("Warning:  Unable to stop service " & servicename)
            Return False
        End Try

        Log("Info: " & servicename + " Services... " & CInt(s.Status))

        Return True
    End Function

    ''' <summary>
    ''' Returns False if a service that exists is not stopped after the wait.
    ''' </summary>
    Function stopFENNOTIXServices() As Boolean
        
    Log("Stopping FENNOTIX Services...")
    
        ' The helpers' return values are ignored here; the result depends only on the check after
        ' the wait.
        stopService("Ixlaria Monitor")
        stopService("Ixlaria File Agent")
 
    wait(10, "Waiting for services to stop...")
    Application.DoEvents()

    If Not (serviceIsStopped("Ixlaria Monitor") And serviceIsStopped("Ixlaria File Agent")) Then
        Log("Warning:  Not all FENNOTIX Services stopped.")
        Return False
    End If

    Log("All FENNOTIX Services stopped.")
        Return True
    End Function

    Private Function serviceIsStopped(ByVal servicename As String) As Boolean
        Try
            ' A fresh controller reads the current status, so StopPending or any other state that
            ' is not Stopped counts as not stopped.
            Return New ServiceController(servicename).Status = ServiceControllerStatus.Stopped
        Catch ex As System.InvalidOperationException
            ' The service does not exist, so it is not running.
            Return True
        End Try
    End Function

    Function startFENNOTIXServices() As Boolean

        Log("Starting FENNOTIX Services...")


    ' The results are not checked, so this method returns True even when a start fails.
    startService("Ixlaria Monitor")
    startService("Ixlaria File Agent")


    wait(10, "Syncronizing settings...")
    Application.DoEvents()


    Log("All FENNOTIX Services started.")
        Return True
    End Function

    Public Sub wait(ByVal interval As Integer, Optional ByVal banner As String = Nothing)
        ' Converts seconds to milliseconds, so 10 becomes 10000. Integer arithmetic overflows for
        ' values above 2147483.
        interval = interval * 1000
        If banner IsNot Nothing Then
            Log(banner)
        End If


        Dim sw As Stopwatch = New Stopwatch()
        sw.Start()
        ' The loop spins without sleeping, keeping the thread busy for the whole interval.
        Do While sw.ElapsedMilliseconds < interval
            ' Allows UI to remain responsive
            Application.DoEvents()
        Loop
        sw.Stop()
    End Sub


End Module
