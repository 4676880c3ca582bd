''' <summary>
''' Wraps a window (Start, Length) into a shared byte array and classifies it as CSTA, SIP or
''' Ignore. UpdateMsg repoints the window and resets Type, and UpdateLen consumes bytes from the
''' front. Substr and toStr decode bytes through modStrByte.BytetoStr at offsets relative to Start.
''' </summary>
Public Class Msg
    Public ar() As Byte
    Public Start As Integer
    Public Length As Integer
    Public Type As modData.EventType

    Public Sub UpdateMsg(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer)
        Me.ar = ar : Me.Start = Start : Me.Length = Length
        Me.Type = modData.EventType.Ignore
        If Start + Length > ar.Length Or Length < 0 Then
            modGeneral.Log("Error -- msg.UpdateMsg  start=" & Start & " length=" & Length)
        End If
    End Sub
    Public Sub UpdateLen(ByVal NewLength As Integer)
        ' Consumes NewLength bytes from the front: Start 10, Length 100, UpdateLen(20) gives Start
        ' 30, Length 80.
        Start += NewLength
        Length -= NewLength
    End Sub
    Public Function GetRTTMessageType() As modData.EventType
        ' CSTA needs two leading zero bytes, a value from modAnalyzeCAP.NtoHl between 6 and 4999,
        ' and ten bytes after the first four that pass isText; otherwise the SIP test decides.
        If ar(Start) = 0 And ar(Start + 1) = 0 Then
            Dim L As Long = modAnalyzeCAP.NtoHl(ar, Start)
            If L < 5000 And L > 5 Then
                If modGeneral.isText(ar, Start + 4, 10) Then
                    Me.Type = modData.EventType.CSTA
                    Return Me.Type
                End If
            End If
        End If
        If modData.isSIP(ar, Start, Length) Then
            Me.Type = modData.EventType.SIP
            Return modData.EventType.SIP
        End If
        Return modData.EventType.Ignore
    End Function
    Public Function Find(ByVal b As Byte) As Integer
        Return Array.IndexOf(ar, b, Start, Length)
    End Function
    Public Function Substr(ByVal Start As Integer) As String
        Return modStrByte.BytetoStr(ar, Me.Start + Start, Length - Start)
    End Function
    Public Function Substr(ByVal Start As Integer, ByVal Length As Integer) As String
        Return modStrByte.BytetoStr(ar, Me.Start + Start, Length)
    End Function
    Public Function toStr() As String
        Return modStrByte.BytetoStr(ar, Start, Length)
    End Function
    Public Sub Clear()
        ar = Nothing
    End Sub
End Class
