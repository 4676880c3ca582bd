' Reads a file on a background thread so the caller can go on working, then hands back its bytes
' gzip-decompressed. StartRead waits for any earlier read to end before starting the next, so only
' one read runs at a time, and c_Res is shared by the thread and the caller. GetResult must follow
' StartRead; it polls until the thread ends, then decompresses. Working tells whether a file name
' is the one last requested.
Option Compare Text

Imports System.Threading
Public Class clsGetFileBackGround
    Private c_Res() As Byte
    Private c_th As System.Threading.Thread
    Private c_FileName As String
    Private c_Length As Long = 0
    Private c_cnt_waitstart As Integer = 0
    Private c_cnt_waitresult As Integer = 0

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Polls every millisecond until the previous thread ends; c_cnt_waitstart counts those waits.
    ''' </summary>
    Public Sub StartRead(ByVal FileName As String)

        Do
            If c_th Is Nothing Then Exit Do
            If c_th.IsAlive = False Then Exit Do
            System.Threading.Thread.Sleep(1)
            c_cnt_waitstart += 1
        Loop

        c_th = New System.Threading.Thread(AddressOf ReadFile)
        c_FileName = FileName
        c_th.Name = "GetFileBackGround"
        c_th.IsBackground = True
        c_th.Start()
    End Sub
    Public Function Working(ByVal FileName As String) As Boolean
        ' The comparison is case-insensitive under Option Compare Text, and it stays True after
        ' the read completes, since c_FileName is not reset.
        If FileName = c_FileName Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Replaces the buffer with a one-element array, so the last file's bytes are no longer held
    ''' here.
    ''' </summary>
    Public Sub Clear()
        ReDim c_Res(0)
    End Sub
    Public Function GetResult(ByRef Length As Long) As Byte()
        Do
            ' Length is set to the raw file length before DeCompressgz receives it. After a failed
            ' read, c_Res is empty and Length is 0.
            If c_th.IsAlive = False Then
                Length = c_Length
                Dim MS As New IO.MemoryStream(c_Res)
                GetResult = DeCompressgz(MS, Length)
                Return GetResult
            End If
            System.Threading.Thread.Sleep(1)
            c_cnt_waitresult += 1
        Loop
    End Function

    ''' <summary>
    ''' Runs on the worker thread; a failure is logged and leaves an empty buffer instead of
    ''' raising.
    ''' </summary>
    Private Sub ReadFile()
        Try
            c_Length = 0
            c_Res = System.IO.File.ReadAllBytes(c_FileName)
            c_Length = c_Res.Length
        Catch ex As Exception
            c_Res = New Byte() {}
            Log("clsGetFileBackGround.ReadFileThread Failed file=" & c_FileName & " len=" & CStr(c_Length))
        End Try
    End Sub

    Private Sub ReadFileDecompress()
        For i As Integer = 1 To 10
            Try
                c_Length = 0
                If c_FileName.EndsWith(".gz", StringComparison.InvariantCultureIgnoreCase) Then
                    c_Res = DeCompressgz(c_FileName, c_Length)
                Else
                    c_Res = System.IO.File.ReadAllBytes(c_FileName)
                    c_Length = c_Res.Length
                End If
                Exit For
            Catch ex As Exception
                If ex.Message.Contains("Can not Access File") Then
                    Log("Info -- Delay 10 Seconds to see if we can Access file " & c_FileName & " latter i=" & CStr(i))
                    Delay(10)
                ElseIf ex.Message.Contains("Unable to Allocate Memory") And i > 5 Then
                    System.IO.File.Create(AppPath & "shutdown-" & AppName & ".txt").Close()
                Else
                    Log("Warning -- clsGetFileBackGround.ReadFileDecompress Thread Failed file=" & c_FileName & _
                        " len=" & CStr(c_Length) & " msg=" & ex.Message & " stack=" & ex.StackTrace & _
                        " ex=" & ex.ToString & " i=" & CStr(i))
                    Delay(10)
                    System.GC.Collect()
                End If
            End Try
        Next
    End Sub

End Class
