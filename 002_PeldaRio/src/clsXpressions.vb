' Rebuilds multi-line SIP messages from a log file and passes each finished message to the batch's
' SIP collector. A line is used only if it is at least 50 characters long once its first bracketed
' part is removed. The nine characters at column 40 then classify it. "D SIPMSG:" starts a message
' and sets its time, and "1 SIPMSG:" lines add text until a line starting with dashes closes it.
' Line counters on the file object are updated as it goes.
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
Public Class clsXpressions
    Private c_Batch As clsBatchforLogs
    Public Sub New(Batch As clsBatchforLogs)
        c_Batch = Batch
    End Sub
    Public Function Process(File As clsFile_UC) As Integer
        Dim LastLineNumber As Integer = 0
        Dim answer As Integer = 0
        Dim HitCount As Integer = 0
        Dim SipCnt As Integer = 0
        Dim S As String = ""
        LastLineNumber = 0
        Dim tDate As Date = #1/1/1980#
        Dim filename As String = File.FullFileName
        Dim dev As String = IP8K
        Dim ip8kIP As String = IP8K
        Dim Direction As MessageDirection
        Dim ProcessedLines As Integer = 0
        If True Then
            Try
                Dim FileLines As String() = GetFileLines(filename, False)
                Dim SipA As String = ""
                Dim SipDate As Date = #1/1/1980#
                Dim SipMsg As String = ""
                For Each S In FileLines
                    File.TotalLines += 1
                    If S.Length >= 50 Then
                        Dim PoundLoc As Integer = -1
                        Dim PoundLast As Integer = -1
                        PoundLoc = S.IndexOf("[")
                        PoundLast = S.IndexOf("]", PoundLoc + 1)
                        Dim dType As String
                        If PoundLoc > -1 AndAlso PoundLast > -1 Then
                            ' Cuts from "[" through the character after "]", capped at the end of
                            ' the line. "ab[xy] cd" becomes "abcd".
                            S = S.Remove(PoundLoc, Math.Min(PoundLast - PoundLoc + 2, S.Length - PoundLoc))
                        End If
                        ' The cut can leave the line shorter than the fixed columns read below.
                        If S.Length < 50 Then Continue For
                        dType = S.Substring(40, 9)
                        Dim CallId As String = S.Substring(25, 14).Trim
                        If dType.Equals("D SIPMSG:") Then
                            ' The first 11 characters hold the time, which is combined with the
                            ' file's date.
                            tDate = GetXressionsLogDate(S.Substring(0, 11), File.FileDate)
                            SipMsg = ""
                            File.ProcessedLines += 1
                        ElseIf dType.Equals("1 SIPMSG:") Then
                            Dim s2 As String = S.Substring(50)
                            ' SipMsg is cleared only by the next "D SIPMSG:" line.
                            If s2.StartsWith("-----") Then
                                ' This will be end of a process
                                SipMsg &= vbCrLf
                                c_Batch.bt_SIP.AddSIPMessage(SipMsg, tDate, dev, ip8kIP, Direction, File)
                            Else
                                SipMsg &= s2 & vbCrLf
                            End If
                            File.ProcessedLines += 1
                        Else
                            File.IgnoreedLines += 1
                        End If

                    End If
                Next
            Catch ex As Exception
                Log("clsXpression.Process", ex, "s=" & S)
                ' Any exception is logged together with the current line, and 0 is returned.
                Return 0
            End Try
        End If
    End Function
End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
