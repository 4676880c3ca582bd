' Rebuilds binary Q.931 messages from hex dump lines and hands each one to clsQ931 and a capture
' file. clsMime owns four clsReadOneMime slots and sends each line to the slot bound to its thread
' ID, binding a free slot when none matches. A slot gathers 16-byte rows until a short row or a
' restart at address 0, and its Flush passes the bytes on.
Option Compare Text

Public Class clsMime
    Private c_Q931 As clsQ931
    Private c_Cap As clsCAPLogger
    Private c_Threads As New List(Of clsReadOneMime)
    Public Sub New(ByVal Q931 As clsQ931, ByVal FileName As String)
        c_Q931 = Q931
        c_Cap = New clsCAPLogger(FileName, True)
        For i As Int32 = 0 To 3
            c_Threads.Add(New clsReadOneMime(c_Q931, c_Cap))
        Next
    End Sub

    ''' <summary>
    ''' When no slot is bound to the thread and none is free, the line is dropped without notice.
    ''' </summary>
    Friend Sub Add(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal NumSec As Integer, ByVal USec As Integer, ByVal FileID As String, ByVal ThreadID As Long)
        For Each m As clsReadOneMime In c_Threads
            If ThreadID = m.ThreadID Then
                m.Add(Ar, Start, Length, NumSec, USec, FileID)
                Return
            End If
        Next
        For Each m As clsReadOneMime In c_Threads
            If m.ThreadID = -1 Then
                m.ThreadID = ThreadID
                m.Add(Ar, Start, Length, NumSec, USec, FileID)
                Return
            End If
        Next

    End Sub
    ''' <summary>
    ''' Flushes partly gathered messages so they still reach clsQ931 and the capture before it is
    ''' closed.
    ''' </summary>
    Public Sub Close()
        Dim Count As Int32 = 0
        For Each m As clsReadOneMime In c_Threads
            If Not m.ThreadID = -1 Then
                Log("Open Mime Thread id=" & m.ThreadID)
                Count += 1
            End If
            m.Flush()
        Next
        Log("Close clsMime with " & Count & " active mimes")
        For Each m As clsReadOneMime In c_Threads
            If Not m.ThreadID = -1 Then
                Log("Open Mime Thread at close id=" & m.ThreadID)
            End If
            m.Flush()
        Next
        c_Cap.Close()
    End Sub
    Public Class clsReadOneMime
        Private Result As New List(Of Byte)
        Private c_LastAddress As Integer = 0
        Private c_LastNumSec As Integer = 0
        Private c_LastUsec As Integer = 0
        Private c_LastFileID As String = ""
        Private c_Q931 As clsQ931
        Private c_Cap As clsCAPLogger
        ''' <summary>
        ''' -1 marks a free slot; Add resets it after a short row ends a message.
        ''' </summary>
        Public ThreadID As Long = -1
        Public Sub New(ByVal Q931 As clsQ931, ByVal CAP As clsCAPLogger)
            c_Cap = CAP
            c_Q931 = Q931
        End Sub
        ''' <summary>
        ''' Each line is four hex address digits, ':' at Start+4, then up to 16 bytes written as two
        ''' hex digits and a space from Start+6. The address must equal the count of bytes gathered
        ''' so far; a line restarting at 0 first flushes the pending message.
        ''' </summary>
        Friend Sub Add(ByVal Ar() As Byte, ByVal Start As Integer, ByVal Length As Integer, ByVal NumSec As Integer, ByVal USec As Integer, ByVal FileID As String)
            Dim Addr As Integer = ArtoHex4(Ar, Start)
            If Addr = 0 AndAlso c_LastAddress <> 0 Then
                Flush()
            End If

            Dim DataStart As Integer = Start + 4
            ' A line without ':' is skipped and the slot stays bound.
            If Ar(DataStart) <> Asc(":") Then Return
            If c_LastNumSec = 0 Then
                c_LastNumSec = NumSec
                c_LastUsec = USec
                c_LastFileID = FileID
            End If

            Dim Add As Integer = 0
            If Addr = c_LastAddress Then
                For i As Integer = Start + 6 To Start + 6 + 48 - 1 Step 3
                    If Ar(i) = Asc(" "c) Then Exit For

                    Result.Add(CByte(HextoInt(Ar(i)) * 16 + HextoInt(Ar(i + 1))))
                    c_LastAddress += 1
                    Add += 1
                Next

            Else
                Log("Did not find end of last Q.931 message correctly addr=" & Addr & " last=" & c_LastAddress & " date=" & ToDate(NumSec) & "-" & USec)
            End If
            ' Any row of fewer than 16 bytes, including one with a mismatched address, ends the
            ' message and frees the slot.
            If Not Add = 16 Then
                Flush()
                ThreadID = -1

            End If

        End Sub
        ''' <summary>
        ''' Time and file ID come from the message's first line; zeroing c_LastNumSec lets the next
        ''' line set them.
        ''' </summary>
        Public Sub Flush()
            If Result.Count > 0 Then
                Dim Ar() As Byte = Result.ToArray
                Result.Clear()
                c_LastAddress = 0
                If Not Ar Is Nothing AndAlso Ar.Length > 0 Then
                    c_Q931.Add(Ar, 0, Ar.Length, c_LastNumSec, c_LastUsec, c_LastFileID, 99, MessageDirection.Unknown, IP8KEP, IP8KEP)
                    c_Cap.WriteTPKTCapElement(Ar, 0, Ar.Length, c_LastNumSec, c_LastUsec, IP8KEP, IP8KEP)
                End If
            End If
            c_LastNumSec = 0
        End Sub

    End Class
End Class
