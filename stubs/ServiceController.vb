' Stand-in for Windows service control: System.ServiceProcess.ServiceController throws
' NotImplementedException under Mono. Declared under the real name, so the parts' calls stay as
' written. Each service is a file named after the service in the folder that the environment
' variable SERVICE_STATE_DIR names; the file holds the state ("Running", "Stopped"). A service
' with no file does not exist.
Imports System.IO

Namespace Global.System.ServiceProcess

    Public Class ServiceController

        Private ReadOnly m_Name As String

        Public Sub New(ByVal name As String)
            m_Name = name
        End Sub

        Public ReadOnly Property ServiceName() As String
            Get
                Return m_Name
            End Get
        End Property

        Public ReadOnly Property DisplayName() As String
            Get
                Return m_Name
            End Get
        End Property

        Private Shared Function StateDir() As String
            Return Environment.GetEnvironmentVariable("SERVICE_STATE_DIR")
        End Function

        Private Function StateFile() As String
            Dim dir As String = StateDir()
            If String.IsNullOrEmpty(dir) OrElse Not File.Exists(Path.Combine(dir, m_Name)) Then
                Throw New InvalidOperationException("Service " & m_Name & " was not found on computer '.'.")
            End If
            Return Path.Combine(dir, m_Name)
        End Function

        Public ReadOnly Property Status() As ServiceControllerStatus
            Get
                Return CType([Enum].Parse(GetType(ServiceControllerStatus), File.ReadAllText(StateFile()).Trim()), ServiceControllerStatus)
            End Get
        End Property

        ''' <summary>The state is read from its file each time, so there is nothing to refresh but the service's existence.</summary>
        Public Sub Refresh()
            StateFile()
        End Sub

        Public Sub Start()
            File.WriteAllText(StateFile(), ServiceControllerStatus.Running.ToString())
        End Sub

        Public Sub [Stop]()
            File.WriteAllText(StateFile(), ServiceControllerStatus.Stopped.ToString())
        End Sub

        Public Sub WaitForStatus(ByVal desiredStatus As ServiceControllerStatus)
            WaitForStatus(desiredStatus, TimeSpan.MaxValue)
        End Sub

        Public Sub WaitForStatus(ByVal desiredStatus As ServiceControllerStatus, ByVal timeout As TimeSpan)
            Dim started As DateTime = DateTime.Now
            Do Until Status = desiredStatus
                If timeout <> TimeSpan.MaxValue AndAlso DateTime.Now - started > timeout Then
                    Throw New Global.System.ServiceProcess.TimeoutException("Time out has expired and the operation has not been completed.")
                End If
                Threading.Thread.Sleep(250)
            Loop
        End Sub

        Public Shared Function GetServices() As ServiceController()
            Dim dir As String = StateDir()
            If String.IsNullOrEmpty(dir) OrElse Not Directory.Exists(dir) Then Return New ServiceController() {}
            Dim list As New Collections.Generic.List(Of ServiceController)
            For Each f As String In Directory.GetFiles(dir)
                list.Add(New ServiceController(Path.GetFileName(f)))
            Next
            Return list.ToArray()
        End Function

    End Class

End Namespace
