' Writes a CSV file line by line through a single StreamWriter, which either constructor opens on
' a freshly deleted path before writing the header row. Every public write method builds one
' comma-joined line and passes it to c_WriteLine. c_WriteLine adds to the running character count
' that Length reports. If a write throws, c_WriteLine logs, reopens the same file in append mode
' and retries once. Close releases the stream, and the writer is unusable afterwards.
Option Compare Text

Public Class clsCSVLogger

    Private c_FileName As String

    Private c_Header As String
    Private c_Stream As System.IO.StreamWriter
    Private c_Cnt As Integer = 0
    ''' <summary>
    ''' Running total of characters handed to the writer, plus one per line for the line terminator.
    ''' </summary>
    Private c_Length As Integer = 0

    Public Sub New(ByVal FileName As String, ByVal Header As String)
        KillFile(FileName)
        c_Stream = New IO.StreamWriter(FileName)
        c_FileName = FileName
        c_WriteLine(Header)
    End Sub

    Public Sub New(ByVal Directory As String, ByVal CSVName As String, ByVal Header As String)
        ' The path is joined with a forward slash, so Directory "logs" and CSVName "traps" give
        ' "logs/traps.csv".
        Dim filename = Directory & "/" & CSVName & ".csv"
        KillFile(filename)
        c_Stream = New IO.StreamWriter(filename)
        c_FileName = filename
        c_WriteLine(Header)
    End Sub

    Public Sub Write(ByVal Data As String)
        c_WriteLine(Data)
    End Sub


    Public Function Length() As Integer
        Return c_Length
    End Function

    Public Sub WriteValuesQuoted(ByVal ParamArray Values() As String)
        Dim Line As New Text.StringBuilder

        ' Each value is wrapped in double quotes and followed by a comma, so ("a","b") builds
        ' "a","b", with a trailing comma before RemoveLast.
        For Each Val As String In Values
            Line.Append("""")
            Line.Append(Val)
            Line.Append(""",")
        Next
        c_WriteLine(RemoveLast(Line.ToString))
    End Sub

    Public Sub WriteValues(ByVal ParamArray Values() As String)
        Dim Line As New Text.StringBuilder
        For Each Val As String In Values
            Line.Append(Val)
            Line.Append(",")
        Next
        c_WriteLine(RemoveLast(Line.ToString))
    End Sub

    ''' <summary>
    ''' The date fills two columns: LogDateFormat first, then the six fractional-second digits, so a
    ''' time ending .1234567 gives 123456.
    ''' </summary>
    Public Sub WriteDateandValues(ByVal [Date] As Date, ByVal ParamArray Values() As String)
        Dim Line As New Text.StringBuilder

        Line.Append(Format([Date], LogDateFormat))
        Line.Append(",")
        Line.Append(Format([Date], "ffffff"))
        Line.Append(",")
        For Each Val As String In Values
            Line.Append(Val)
            Line.Append(",")
        Next
        c_WriteLine(RemoveLast(Line.ToString))
    End Sub

    ''' <summary>
    ''' Numsec is converted through ToDate, and Usec is written as a plain integer without padding,
    ''' so 42 becomes "42" rather than "000042".
    ''' </summary>
    Public Sub WriteDateandValues(ByVal Numsec As Integer, ByVal Usec As Integer, ByVal ParamArray Values() As String)
        Dim Line As New Text.StringBuilder

        Line.Append(Format(ToDate(Numsec), LogDateFormat))
        Line.Append(",")
        Line.Append(Usec.ToString)
        Line.Append(",")
        For Each Val As String In Values
            Line.Append(Val)
            Line.Append(",")
        Next
        c_WriteLine(RemoveLast(Line.ToString))
    End Sub

    ''' <summary>
    ''' String values add one column and Date values add two, date then fractional digits; values of
    ''' any other type add nothing. A Byte() ends the pending line and writes BytetoStr of the array
    ''' and the next two values as its own line. A new line is then started with an empty first
    ''' column.
    ''' </summary>
    Public Sub WriteComplexValues(ByVal ParamArray Values() As Object)
        Dim n As Integer
        Dim line As String = ""

        For n = 0 To Values.Length - 1
            Dim Obj = Values(n)

            If Obj.GetType Is GetType(String) Then
                line = line & CStr(Obj) & ","
            End If

            If Obj.GetType Is GetType(Date) Then
                Dim d = CDate(Obj)
                line = line & Format(d, LogDateFormat) & "," & Format(d, "ffffff") & ","
            End If
            If Obj.GetType Is GetType(Byte()) Then
                c_WriteLine(RemoveLast(line))
                line = ","
                c_WriteLine(BytetoStr(CType(Obj, Byte()), Values(n + 1), Values(n + 2)))
                ' The two values after the array were consumed as BytetoStr arguments, so they are
                ' skipped here and the loop's own step moves past them.
                n = n + 2   '/ skip the next two values in list
            End If
        Next
        c_WriteLine(RemoveLast(line))
    End Sub

    Public Sub WriteStandardRTT(ByVal [Date] As Date, ByVal type As String, ByVal IP_A As String, ByVal IP_B As String, ByVal Ar() As Byte, ByVal Start As Integer, ByVal Len As Integer)
        ' The BytetoStr output is wrapped in quotes so that it stays one CSV field.
        Dim line As String = Format([Date], LogDateFormat) & "," & Format([Date], "ffffff") & "," & type & "," & IP_A & "," & IP_B & ",""" & BytetoStr(Ar, Start, Len) & """"
        c_WriteLine(line)
    End Sub


    Public Sub c_WriteLine(ByVal s As String)
        ' The length is added before the write, so it still counts a line whose retry fails.
        c_Length = c_Length + s.Length + 1  ' add length of a carriage return

        Try
            c_Stream.WriteLine(s)
        Catch ex As Exception
            ' Close errors are swallowed. The reopen passes True for append so earlier lines
            ' survive, and a second failure propagates to the caller.
            Log("Can not write csv file=" & c_FileName & " will attempt to reopen the file")
            Try
                c_Stream.Close()
            Catch
            End Try
            c_Stream = New IO.StreamWriter(c_FileName, True)
            c_Stream.WriteLine(s)
        End Try
    End Sub

    Public Sub Close()
        c_Stream.Close()
    End Sub


End Class
