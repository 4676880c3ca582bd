' Reads gzip files or in-memory gzip streams into one preallocated byte array, and writes gzip
' copies of files. The decompressors size the array from the compressed length, retry the
' allocation after a garbage collection, and return the decompressed byte count through the ByRef
' Length. The array is usually larger than the data, so callers must use only its first Length
' bytes. Compression streams the input through a fixed buffer into a GZipStream over the output
' file, or passes the work to clsCompressBackGround.
Imports System.IO
Imports System.IO.Compression

Module modCompress
    Sub TestGZ()
        Dim sf As String
        sf = AppPath & AppName & ".log"
        sf = "c:\8700\TraceTest\MLHG_trace.20070714041440.01.txt"
    End Sub


    Public Function DeCompressgz(ByVal FileName As String, ByRef Length As Long) As Byte()
        Dim s As FileStream = Nothing
        Dim comp As GZipStream = Nothing
        Dim Tries As Integer = 0
        Dim b() As Byte = {}
        Dim i As Integer = 0
        ' Starting size of the output buffer. ReDim b(num) makes num+1 elements, so 30,000,000
        ' gives 30,000,001 bytes.
        Dim num As Integer = 30000000
        Dim ex As Exception
        ' Compressed files over 4,000,000 bytes start at 120,000,000 instead.
        If FileLen(FileName) > 4000000 Then
            'will need more room to decomp
            num = 120000000
            GC.Collect()
        End If
        ' Allocation is retried with a collection between attempts, and the sixth failure throws.
        Do
            Try
                ReDim b(num)
                Exit Do
            Catch ex
                Tries = Tries + 1
                GC.Collect()
                'Looks like we can get all the memory we can out of 300 MB
            End Try
            If Tries > 5 Then Throw New Exception("Unable to Allocate Memory")
        Loop
        If Tries > 0 Then
            Log("Tried " & Tries & " times to get memory for Decompress memory=" & _
                Format(GetUsedMemory, "#,0.") & " of file=" & FileName)
        End If
        Try
            ' Each pass reopens the file and decompresses from the start with a single Read into
            ' b.
            For i = 1 To 5
                s = New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                comp = New GZipStream(s, CompressionMode.Decompress)
                Length = comp.Read(b, 0, num)
                ' A read that returns fewer than num bytes is taken as the whole file. A full
                ' buffer means more data may remain, so num grows by 25,000,000 and the file is
                ' read again: 30,000,000, then 55,000,000, 80,000,000, 105,000,000 and
                ' 130,000,000.
                If Length <> num Then
                    'all data has been read
                    s.Close()
                    comp.Close()
                    Return b
                End If
                comp.Close()
                s.Close()
                'Try again with a biggger buffer
                num = num + 25000000
                If i < 5 Then ReDim b(num)
                GC.Collect()
                lg.LogOnce("Warning -- Needed to Increase the size of the buffer for decompression i=" & i & _
                    " size=" & num & " file=" & FileName, "DeCompressgz i=" & i)
                ' On the fifth full read b is not enlarged, so the caller gets the 130,000,000
                ' bytes already read and Length equal to that count.
                If i = 5 Then
                    s.Close()
                    comp.Close()
                    Log("Error -- Unable to decompress completly a file len=" & Length & "  file=" & FileName _
                    & " size=" & num)
                    Return b
                End If
            Next
        Catch ex
            If comp IsNot Nothing Then comp.Close()
            If s IsNot Nothing Then s.Close()
            ' Sharing failures become a fixed message, and every other error is rethrown with its
            ' text prefixed.
            If ex.Message.Contains("cannot access") Then Throw New Exception("Can not Access File")
            Throw (New Exception("Error Reading -> " & ex.Message))
        End Try
        Return b
    End Function
    Public Function DeCompressgz(ByVal Stream As MemoryStream, ByRef Length As Long) As Byte()
        Dim comp As GZipStream
        Dim Tries As Integer = 0
        Dim b() As Byte = {}
        Dim num As Integer
        Dim ex As Exception
        ' This overload starts at 150,000,000 for streams of 4,000,000 bytes or more, and it never
        ' grows the buffer.
        If Stream.Length < 4000000 Then
            num = 30000000
        Else
            'will need more room to decomp
            num = 150000000
        End If
        Do
            Try
                ReDim b(num)
                Exit Do
            Catch ex
                Tries = Tries + 1
                GC.Collect()
                'Looks like we can get all the memory we can out of 300 MB
            End Try
            If Tries > 5 Then Throw New Exception("Unable Able to Allocate Memory")
        Loop
        If Tries > 0 Then
            Log("Tried " & Tries & " times to get memory for Decompress")
        End If
        Try
            comp = New GZipStream(Stream, CompressionMode.Decompress)
            ' Only one Read is made, so Length is whatever that call returns. The caller's stream
            ' is closed here as well.
            Length = comp.Read(b, 0, num)
            Stream.Close()
            comp.Close()
            Return b
        Catch ex
            If ex.Message.Contains("cannot access") Then Throw New Exception("Can not Access File")
            Throw (New Exception("Error Reading -> " & ex.Message))
        End Try
        Return b
    End Function

    Public Sub CompressFile(ByVal InputFilePath As String, ByVal OutputFilePath As String, ByVal BackGround As Boolean)
        'using a BackGround thread will not work because the object gets destried while still being used. 7/20/2011
        If BackGround Then
            Dim t As New clsCompressBackGround(InputFilePath, OutputFilePath)
            t.ThreadCompressFile()
            Exit Sub
        End If
        Dim s1 As System.IO.FileStream = Nothing
        Dim s3 As System.IO.FileStream = Nothing
        Dim g As GZipStream = Nothing
        Try
            s1 = System.IO.File.Open(InputFilePath, IO.FileMode.Open, _
                                   IO.FileAccess.Read, IO.FileShare.Read)
            s3 = System.IO.File.Open(OutputFilePath, IO.FileMode.Create)
            g = New GZipStream(s3, CompressionMode.Compress)
            Dim i As Integer = 0
            ' Upper bound 4096 gives a 4,097-byte chunk buffer.
            Dim bytes(4096) As Byte
            Do
                i = s1.Read(bytes, 0, bytes.Length)
                g.Write(bytes, 0, i)
            Loop Until i <= 0
            ' Closing the GZipStream writes the gzip trailer. The Finally block closes whatever is
            ' still open, including after errors.
            g.Close()
            s1.Close()
        Catch ex As UnauthorizedAccessException
            Log("Warning -- CompressFile can not access file InFile=" & InputFilePath & " OutFile=" & OutputFilePath)
        Catch ex As Exception
            Log("CompressFile", ex, "InFile=" & InputFilePath & " OutFile=" & OutputFilePath)
        Finally
            If s1 IsNot Nothing Then s1.Close()
            Try
                If g IsNot Nothing Then g.Close()
                If s3 IsNot Nothing Then s3.Close()
            Catch
            End Try
        End Try
    End Sub
End Module
