Option Compare Text
Imports System.IO
' Taken unchanged from 001_Ixlaria/src/clsRapidStat.vb, whose other classes 002 holds in its own files.
''' <summary>
''' Holds the whole log in memory. Lines are expected to start with a timestamp and end with CRLF.
''' </summary>
Class clsLogAnalysis
    Private c_ar() As Byte
    Private b_crlf() As Byte = StrToByte(vbCrLf)
    Public Sub New(ByVal LogFile As String)
        Update(LogFile)
    End Sub
    Public Sub Update(ByVal FileName As String)
        ' An instance with no log file gets no data, so its counts are 0 and its times are 1980.
        If FileName.Equals("") Then Exit Sub
        ' FileLen runs outside the Try, so a missing file raises to the caller instead of leaving
        ' c_ar Nothing. The size is shown in millions of bytes, so 2,345,678 becomes 2.35.
        Dim PT As New clsProgramTimer("ReadLog -> " & FileName & " len=" & Math.Round(FileLen(FileName) / 1000000, 2).ToString & " mb")
        Try
            c_ar = File.ReadAllBytes(FileName)
        Catch
            ' A failed read leaves c_ar Nothing, and every accessor then returns 0, "" or the 1980
            ' date.
            c_ar = Nothing
        End Try
        PT.Finished()
    End Sub
    Public Function Start_Time() As Date
        ' 1/1/1980 is the shared "no data" value and shows as "01-01 00:00:00" in the grid.
        If c_ar Is Nothing Then Return #1/1/1980#
        ' More than 20 bytes are required before the 18-character timestamp is read.
        If c_ar.Length <= 20 Then Return #1/1/1980#
        Return LogTimetoDate(BytetoStr(c_ar, 0, 18))

    End Function
    Public Function Last_Time() As Date
        If c_ar Is Nothing Then Return #1/1/1980#
        ' Starting four bytes from the end steps past the final CRLF, so the backward scan finds
        ' the line feed before the last line. With no line feed, Start ends at -1 and reading
        ' begins at byte 0.
        Dim Start As Integer = c_ar.Length - 4
        Do While Start >= 0
            If c_ar(Start) = 10 Then
                Exit Do
            End If
            Start -= 1
        Loop
        Return LogTimetoDate(BytetoStr(c_ar, Start + 1, 18))

    End Function
    Public Function Last_Line() As String
        If c_ar Is Nothing Then Return ""
        Dim Start As Integer = c_ar.Length - 4
        Do While Start >= 0
            If c_ar(Start) = 10 Then
                Exit Do
            End If
            Start -= 1
        Loop
        ' Start+24 skips the line feed and the 23-byte prefix, and the length leaves out that
        ' prefix and the closing CRLF. With 100 bytes and the last LF at 60, bytes 84 to 97 are
        ' returned.
        Return (BytetoStr(c_ar, Start + 24, c_ar.Length - Start - 26))
    End Function
    Public Function Errors() As Integer
        Return NumberofStrings(StrToByte("Error -- "))
    End Function
    Public Function Exceptions() As Integer
        Return NumberofStrings(StrToByte("-- Exception --"))
    End Function
    Public Function AnalyzeLog(ByVal FileName As String, Errors As Boolean, GapSeconds As Double) As Boolean
        Dim LastDateTime As Date = #1/1/1980#
        Dim LineTime As Date
        Dim LastBytes As Integer = 0
        Dim StartBytes As Integer = 0
        Dim LastLine As String = ""
        Dim s3 As New System.Text.StringBuilder
        Dim s As New System.Text.StringBuilder
        Try
Top:
            Dim LineStr As String = BytetoLine(c_ar, LastBytes)
            If Errors And LineStr.Contains("Error --") Then
                s.AppendLine("------------ Error ------------------")
                s.AppendLine(LineStr)
                s.AppendLine("")
            End If
            If GapSeconds > 0 Then
                If LineStr.Length > 20 Then
                    Try
                        ' The year is a fixed placeholder, so only differences between lines carry
                        ' meaning.
                        Dim Str As String = "2009" & "-" & LineStr.Substring(0, 6) & LineStr.Substring(5, 9)
                        ' The four digits after the seconds are divided by ten, so "1234" adds
                        ' 123.4 ms.
                        Dim MS As Double = toInt(LineStr.Substring(15, 4)) / 10
                        ' If parsing fails, LineTime keeps its previous value instead of raising.
                        LineTime = CDate(Str).AddMilliseconds(MS)
                    Catch

                    End Try

                    ' The first parsed line seeds the comparison, so it never reports a gap.
                    If LastDateTime = #1/1/1980# Then
                        LastDateTime = LineTime
                    End If
                    Dim Span As Double = (LineTime - LastDateTime).TotalSeconds
                    If Span > GapSeconds AndAlso Not LineStr.Contains("-- Start") Then
                        s3.AppendLine("------------ " & Format(Span, "###0.00") & " Seconds ------------------")
                        s3.AppendLine(LastLine)
                        s3.AppendLine(LineStr)
                        s3.AppendLine("")

                    End If
                    LastDateTime = LineTime
                End If
                LastLine = LineStr
            End If
            ' Advancing by the string length plus two assumes CRLF endings and one byte per
            ' character; otherwise the offsets drift.
            LastBytes += LineStr.Length + 2
            If LastBytes < c_ar.Length Then
                GoTo Top
            End If
            ' Errors are written first, replacing the file, and then the gaps are appended.
            File.WriteAllText(FileName, s.ToString)
            File.AppendAllText(FileName, s3.ToString)
            Return True
        Catch ex As Exception
            Log("SaveGaps", ex)
            Return False

        End Try
    End Function
    Public Function NumberofStrings(ByVal Search() As Byte) As Integer
        If c_ar Is Nothing Then Return 0

        Dim start As Integer = 0
        Dim ctStrings As Integer = 0
        Dim Len As Integer = c_ar.Length
        Do
            start = FindStr(c_ar, start, Len, Search)
            If start < 0 Then Exit Do

            ctStrings += 1
            ' Skipping past the match counts non-overlapping occurrences. Len always holds the
            ' bytes remaining after start.
            start += Search.Length
            Len = c_ar.Length - start

        Loop
        Return ctStrings
    End Function
    Public Function LogTimetoDate(ByVal s As String) As Date
        Try
            ' Character 5 is dropped and the current year is inserted: "MM-dd" plus " yyyy " plus
            ' "HH:mm:ss". Lines from an earlier year therefore get this year.
            s = s.Substring(0, 5) & Format(Now, " yyyy ") & s.Substring(6, 8)
            Return CDate(s)
        Catch
            Return #1/1/1980#

        End Try
    End Function

End Class
