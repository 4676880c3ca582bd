' Writes comma-separated log lines to one file that stays open in a StreamWriter for the life of
' the object. Each constructor passes the path to KillFile, opens a new writer and writes the
' header as the first line; a failure there is only logged. Every write method builds its text and
' hands it to c_WriteLine, which is the only code that touches the stream and keeps the count that
' Length reports.
Option Compare Text

Imports System.IO
Imports System.Text

Public Class clsCSVLogger
    Private c_FileName As String
    Private c_Header As String
    Private c_Stream As StreamWriter
    Private c_Cnt As Integer = 0
    ''' <summary>
    ''' Running count of characters written, plus one per line for the terminator; it grows before
    ''' the write is tried, so a failed write is still counted.
    ''' </summary>
    Private c_Length As Integer = 0

    Public Sub New(ByVal FileName As String, ByVal Header As String)
        Try
            KillFile(FileName)
            c_Stream = New StreamWriter(FileName)
            c_FileName = FileName
            c_WriteLine(Header)
        Catch ex As Exception
            Log("clsCSVLogger.new(FileName)", ex, "FileName=" & FileName)
        End Try
    End Sub

    Public Sub New(ByVal Directory As String, ByVal CSVName As String, ByVal Header As String)
        Dim FileName As String
        Try
            FileName = Directory & "/" & AppName & "_" & CSVName & ".csv"
            KillFile(FileName)
            c_Stream = New StreamWriter(FileName)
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


    Public Sub WriteValuesQuoted(ByVal ParamArray Values() As String)
        Dim sb As New StringBuilder

        For Each s As String In Values
            ' Each value is quoted and followed by a comma, so values a and b build "a","b",
            ' before RemoveLast is applied.
            sb.Append("""" & s & """,")
        Next
        c_WriteLine(RemoveLast(sb.ToString))
    End Sub

    Public Sub WriteValues(ByVal ParamArray Values() As String)
        Try
            ' A Nothing array writes no line, while an empty array writes an empty line through
            ' Join.
            If Values Is Nothing Then Exit Sub
            c_WriteLine(Join(Values, ","))
        Catch ex As Exception
            Log("csvlogger.writevalues", ex, "")
        End Try
    End Sub
    Public Sub WriteDateandValues(ByVal [Date] As Date, ByVal ParamArray Values() As String)
        Dim s As String
        Dim sb As New StringBuilder

        ' The date fills two columns: the general date/time pattern, then six fractional-second
        ' digits, so 12:00:01.25 gives 250000.
        sb.Append(Format([Date], "G"))
        sb.Append(",")
        sb.Append(Format([Date], "ffffff"))
        sb.Append(",")
        For Each s In Values
            sb.Append(s)
            sb.Append(",")
        Next
        c_WriteLine(RemoveLast(sb.ToString))
    End Sub

    Public Sub WriteDateandValues(ByVal Numsec As Integer, ByVal Usec As Integer, ByVal ParamArray Values() As String)
        Dim s As String
        Dim sb As New StringBuilder

        ' Usec is written as a plain integer with no zero padding, so 42 stays 42 rather than
        ' 000042.
        sb.Append(Format(ToDate(Numsec), "G"))
        sb.Append(",")
        sb.Append(Usec.ToString)
        sb.Append(",")
        For Each s In Values
            sb.Append(s)
            sb.Append(",")
        Next
        c_WriteLine(RemoveLast(sb.ToString))
    End Sub

    Public Sub WriteComplexValues(ByVal ParamArray Values() As Object)
        Dim obj As Object
        Dim s As String = ""
        Dim i As Integer
        Dim dt As Date

        ' A Byte() element takes the next two elements as start and length and goes on its own
        ' line, which ends the line built so far. The line after it starts with an empty column,
        ' so ("x", bytes, 0, 4, "y") builds "x,", the byte text, then ",y,". Other types are
        ' skipped, and a Nothing element throws from GetType.
        For i = 0 To Values.Length - 1
            obj = Values(i)
            If obj.GetType Is GetType(String) Then
                s = s & CStr(obj) & ","
            End If

            If obj.GetType Is GetType(Date) Then
                dt = CDate(obj)
                s = s & Format(dt, "G") & "," & Format(dt, "ffffff") & ","
            End If

            If obj.GetType Is GetType(Byte()) Then
                c_WriteLine(RemoveLast(s))
                s = ","
                c_WriteLine(BytetoStr(CType(obj, Byte()), CInt(Values(i + 1)), CInt(Values(i + 2))))
                i = i + 2
            End If
        Next
        c_WriteLine(RemoveLast(s))
    End Sub

    Public Sub WriteStandardRTT(ByVal [Date] As Date, ByVal type As String, ByVal IP_A As String, ByVal IP_B As String, ByVal Ar As Byte(), ByVal Start As Integer, ByVal Len As Integer)
        Dim s As String

        s = Format([Date], "G") & "," & Format([Date], "ffffff") & "," & type & "," & IP_A & "," & IP_B & ",""" & BytetoStr(Ar, Start, Len) & """"
        c_WriteLine(s)
    End Sub

    Public Sub c_WriteLine(ByVal s As String)
        c_Length = c_Length + s.Length + 1
        Try
            c_Stream.WriteLine(s)
        Catch ex As Exception
            ' The writer is closed, ignoring errors, and reopened on the same file in append mode,
            ' then the line is written once more. A second failure goes to the caller, and a write
            ' after Close also takes this path.
            lg.log("Can not write csv file=" & c_FileName & " will attempt to reopen the file")
            Try
                c_Stream.Close()
            Catch
            End Try
            c_Stream = New StreamWriter(c_FileName, True)
            c_Stream.WriteLine(s)
        End Try

    End Sub
    Public Sub Close()
        c_Stream.Close()
    End Sub
End Class
