''' <summary>
''' Holds the open UDP connections, forwards the one-second timer tick to each one and closes them
''' all together. Add builds each clsUDP with a reference back to this collection.
''' </summary>
Public Class clsUDPs
    Friend UDPs As New List(Of clsUDP)

    Public Function Add(ByVal IPAddress As String, ByVal ConnectionName As String, ByVal RecvPort As Integer, ByVal SendPort As Integer) As clsUDP
        Dim udp As clsUDP = New clsUDP(Me, ConnectionName, IPAddress, RecvPort, SendPort)
        UDPs.Add(udp)
        Return udp
    End Function

    Public Sub TimerHitSecond(ByVal cnt As Long)
        For Each u In UDPs
            u.TimerHitSecond(cnt)
        Next
    End Sub

    Public Sub Close()
        Dim stillOpen As New List(Of clsUDP)


        For Each u In UDPs
            ' When m_SIPP is set, CloseMainWindow is tried first with failures ignored, and
            ' DoEvents then lets pending messages run before the connection closes.
            If u.m_SIPP IsNot Nothing Then
                Try
                    u.m_SIPP.CloseMainWindow()
                Catch
                End Try
                My.Application.DoEvents()
            End If
            If Not u.Close() Then stillOpen.Add(u)
        Next
        ' Closed connections leave the list; any that failed to close stay listed so a later Close can try again.
        UDPs.Clear()
        UDPs.AddRange(stillOpen)
    End Sub

    Public Function GetUDP() As clsUDP
        For Each u In UDPs
        Next
        Return Nothing
    End Function
    Public Function GetUDP(ByVal type As String) As clsUDP
        For Each u In UDPs
        Next
        Return Nothing
    End Function
End Class
