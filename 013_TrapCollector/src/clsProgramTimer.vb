''' <summary>
''' Measures and logs elapsed wall-clock time for a named job. The constructor marks the start, and
''' each Intermediate call logs the time since the previous mark and resets it. Finished logs the
''' last lap plus the total, or only the total when no lap was marked. All output goes through LLog,
''' which writes nothing when the timer was built with DisplayResult False.
''' </summary>
Public Class clsProgramTimer
    Dim StartTime As DateTime
    Dim IntermediateTime As DateTime
    Dim TimerName As String
    Dim LogResult As Boolean

    Public Sub New(ByVal Name As String)
        StartTime = Now
        TimerName = Name
        IntermediateTime = StartTime
        LogResult = True
    End Sub
    Public Sub New(ByVal Name As String, ByVal DisplayResult As Boolean)
        StartTime = Now
        TimerName = Name
        IntermediateTime = StartTime
        LogResult = DisplayResult
    End Sub

    Private Function ElapsedTime(ByVal dt As TimeSpan) As String

        ' "###0.###" keeps up to three decimals, so 1.23456 s gives "1.235 seconds" and 2 s gives
        ' "2 seconds".
        Return Format(dt.TotalSeconds, "###0.###") & " seconds"
    End Function
    Public Sub Intermediate(ByVal Action As String)
        LLog("Processing Time for Action " & Action & " was " & ElapsedTime(Now - IntermediateTime))
        IntermediateTime = Now
    End Sub
    Public Sub Intermediate()
        LLog("Processing Time for " & TimerName & " was " & ElapsedTime(Now - IntermediateTime))
        IntermediateTime = Now
    End Sub
    Public Sub Finished(ByVal Action As String)
        ' IntermediateTime still equals StartTime only if Intermediate was never called, so the
        ' whole run is one interval.
        If IntermediateTime = StartTime Then
            LLog("Processing Time for " & TimerName & " was " & ElapsedTime(Now - StartTime))
        Else
            LLog("Processing Time for Action " & Action & " was " & ElapsedTime(Now - IntermediateTime))
            LLog("Total Preocessing Time for " & TimerName & " was " & ElapsedTime(Now - StartTime))

        End If
    End Sub
    Public Sub Finished()
        If IntermediateTime = StartTime Then
            LLog("Processing Time for " & TimerName & " was " & ElapsedTime(Now - StartTime))

        Else
            LLog("Processing Time for " & TimerName & " was " & ElapsedTime(Now - IntermediateTime))
            LLog("Total Processing Time for " & TimerName & " was " & ElapsedTime(Now - StartTime))

        End If


    End Sub
    Public Sub LLog(ByVal s As String)
        If LogResult Then
            Log(s)
        End If
    End Sub
End Class
