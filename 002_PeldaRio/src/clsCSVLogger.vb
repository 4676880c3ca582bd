' Writes comma-separated rows to a text file, one line per call. Both constructors delete any
' existing file at the path, open a new StreamWriter and write the header row. Every Write variant
' builds its row as a string and passes it to c_WriteLine, which also keeps a running character
' count. If a write throws, c_WriteLine closes the stream, reopens the same file for appending and
' tries once more. Call Close when done so that buffered output reaches the file.
Option Compare Text

Public Class clsCSVLogger

    Private c_FileName As String
    Private c_Header As String
    Private c_Stream As IO.StreamWriter
    Private c_Cnt As Integer = 0

    ''' <summary>
    ''' Running total of characters handed to c_WriteLine, plus one per row for the line break; it
    ''' is added before the write, so failed writes are counted too.
    ''' </summary>
    Private c_Length As Integer = 0

    Public Sub New(ByVal FileName As String, ByVal Header As String)
        Try
            KillFile(FileName)

            c_Stream = New IO.StreamWriter(FileName)
            c_FileName = FileName
            c_WriteLine(Header)
        Catch ex As Exception
            Log("clsCSVLogger.new(FileName)", ex, "FileName=" & FileName)
        End Try
    End Sub

    Public Sub New(ByVal Directory As String, ByVal CSVName As String, ByVal Header As String)
        Try
            ' For example, Directory "logs" and CSVName "rtt" give "logs/" & AppName & "_rtt.csv".
            Dim FileName As String = Directory & "/" & AppName & "_" & CSVName & ".csv"
            KillFile(FileName)
            c_Stream = New IO.StreamWriter(FileName)
            c_FileName = FileName
            c_WriteLine(Header)
        Catch ex As Exception
            Log("clsCSVLogger.new(Directory)", ex, "")
        End Try
    End Sub

    Public Sub Write(ByVal Data As String)
        c_WriteLine(Data)
    End Sub

    Public Function Length() As Integer
        Return c_Length
    End Function

    Public Sub Flush()
        c_Stream.Flush()
    End Sub

    ''' <summary>
    ''' Each value is wrapped in double quotes and followed by a comma, so ("a","b") builds "a","b",
    ''' with the trailing comma, before RemoveLast.
    ''' </summary>
    Public Sub WriteValuesQuoted(ByVal ParamArray Values() As String)
        Dim sb = New Text.StringBuilder
        For Each Value In Values
            sb.Append("""")
            sb.Append(Value)
            sb.Append(""",")
        Next
        c_WriteLine(RemoveLast(sb.ToString))
    End Sub

    Public Sub WriteValues(ByVal ParamArray Values() As String)
        Try
            If Values Is Nothing Then Exit Sub
            c_WriteLine(Join(Values, ","))
        Catch ex As Exception
            Log("csvlogger.writevalues", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' The date fills two columns: the "G" general format, then "ffffff", the fraction of the
    ''' second to six digits.
    ''' </summary>
    Public Sub WriteDateandValues(ByVal [Date] As Date, ByVal ParamArray Values() As String)
        Dim sb = New Text.StringBuilder
        sb.Append(Format([Date], "G"))
        sb.Append(",")
        sb.Append(Format([Date], "ffffff"))
        sb.Append(",")
        For Each Value In Values
            sb.Append(Value)
            sb.Append(",")
        Next
        c_WriteLine(RemoveLast(sb.ToString))
    End Sub

    ''' <summary>
    ''' Same column layout as the Date overload, but the first column comes from ToDate(Numsec) and
    ''' the second is Usec written as it is.
    ''' </summary>
    Public Sub WriteDateandValues(ByVal Numsec As Integer, ByVal Usec As Integer, ByVal ParamArray Values() As String)
        Dim sb = New Text.StringBuilder
        sb.Append(Format(ToDate(Numsec), "G"))
        sb.Append(",")
        sb.Append(Usec.ToString)
        sb.Append(",")
        For Each Value In Values
            sb.Append(Value)
            sb.Append(",")
        Next
        c_WriteLine(RemoveLast(sb.ToString))
    End Sub


    Public Sub WriteComplexValues(ByVal ParamArray Values As Object())
        Dim CSVString As String = ""
        For i As Integer = 0 To Values.Length - 1
            Dim o As Object = Values(i)
            ' Strings and Dates collect into one row, and values of any other type are skipped.
            If o.GetType Is GetType(String) Then
                CSVString &= o & ","
            End If
            If o.GetType Is GetType(Date) Then
                Dim d As Date = o
                CSVString &= Format(d, "G") & "," & Format(d, "ffffff") & ","
            End If
            ' A Byte() ends the current row and must be followed by two more values that go with
            ' it to BytetoStr. The result is written as its own line, and the loop skips those two
            ' values. The next row then starts with a comma.
            If o.GetType Is GetType(Byte()) Then
                c_WriteLine(RemoveLast(CSVString))
                CSVString = ","
                c_WriteLine(BytetoStr(o, Values(i + 1), Values(i + 2)))
                i += 2
            End If
        Next
        c_WriteLine(RemoveLast(CSVString))
    End Sub

    Public Sub WriteStandardRTT(ByVal [Date] As Date, ByVal type As String, ByVal IP_A As String, ByVal IP_B As String, ByVal Ar() As Byte, ByVal Start As Integer, ByVal Len As Integer)
        ' The BytetoStr text is wrapped in quotes as the last column.
        Dim s = Format([Date], "G") & "," & Format([Date], "ffffff") & "," & type & "," _
                & IP_A & "," & IP_B & ",""" & BytetoStr(Ar, Start, Len) & """"
        c_WriteLine(s)
    End Sub

    Public Sub c_WriteLine(ByVal s As String)
        c_Length += s.Length + 1
        Try
            c_Stream.WriteLine(s)
        Catch ex As Exception
            lg.log("Can not write csv file=" & c_FileName & " will attempt to reopen the file")
            Try
                c_Stream.Close()
            Catch
            End Try
            ' Opening with append set to True keeps the rows already written. If this retry fails,
            ' the exception is not caught here and goes to the caller.
            c_Stream = New IO.StreamWriter(c_FileName, True)
            c_Stream.WriteLine(s)
        End Try
    End Sub

    Public Sub Close()
        c_Stream.Close()
    End Sub


End Class
