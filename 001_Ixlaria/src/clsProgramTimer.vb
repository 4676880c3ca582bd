''' <summary>
''' Measures and logs elapsed wall-clock time for a named operation. It keeps a start time and a lap
''' time: Intermediate logs the time since the last lap and resets it. Finished logs either the
''' single span or both the last lap and the total, depending on whether a lap was taken. When
''' constructed with DisplayResult False, every message is suppressed through LLog.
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
        ' Example: 3.456 elapsed seconds gives "3.46 seconds".
        Return Format(dt.TotalSeconds, "###0.00") & " seconds"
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
        ' Equal times mean no Intermediate call has moved the lap marker, so one total line is
        ' enough.
        If IntermediateTime = StartTime Then
            'there was no intermediateTime set
            LLog("Processing Time for " & TimerName & " action " & Action & " was " & ElapsedTime(Now - StartTime))

        Else
            LLog("Processing Time for Action " & Action & " was " & ElapsedTime(Now - IntermediateTime))
            LLog("Total Preocessing Time for " & TimerName & " was " & ElapsedTime(Now - StartTime))
        End If
    End Sub
    Public Sub Finished()
        If IntermediateTime = StartTime Then
            'there was no intermediateTime set
            LLog("Processing Time for " & TimerName & " was " & ElapsedTime(Now - StartTime))
        Else
            LLog("Processing Time for " & TimerName & " was " & ElapsedTime(Now - IntermediateTime))
            LLog("Total Processing Time for " & TimerName & " was " & ElapsedTime(Now - StartTime))
        End If
    End Sub
    Public Sub Finished(ByVal TimeValue As Integer)
        ' Logs nothing when the run was shorter than TimeValue seconds, so only slow runs are
        ' reported.
        If (Now - StartTime).TotalSeconds < TimeValue Then Return
        If IntermediateTime = StartTime Then
            'there was no intermediateTime set
            LLog("Processing Time for " & TimerName & " was " & ElapsedTime(Now - StartTime))
        Else
            LLog("Processing Time for " & TimerName & " was " & ElapsedTime(Now - IntermediateTime))
            LLog("Total Processing Time for " & TimerName & " was " & ElapsedTime(Now - StartTime))
        End If
    End Sub

    Sub LLog(ByVal s As String)
        If LogResult Then
            Log(s)
        End If
    End Sub

End Class
