Option Compare Text
''' <summary>
''' The date helpers that this part calls, taken from 002's modDateTime as they are (its whole file
''' names 002's batch class). 1/1/1980 stands for no date, as everywhere in this part.
''' </summary>
Module modDateTime
    Public Const StdDBDateFormat As String = "yyyy-MM-dd"
    Public Const NullDate As DateTime = #1/1/1980#
    ''' <summary>
    ''' The leading ".*" is greedy, so when a path holds several yyyy_MM_dd groups the last one is
    ''' used.
    ''' </summary>
    Public FileBrokerDateRegex As New System.Text.RegularExpressions.Regex(".*([0-9]{4})_([0-9]{2})_([0-9]{2})")
    Private rg_14_digits As New System.Text.RegularExpressions.Regex("[0-9]{14}")
    Private device_20T_digits As New System.Text.RegularExpressions.Regex("[0-9]{8}[Tt][0-9]{6}[-+][0-9]{4}")
    Private device_19_offset_digits As New System.Text.RegularExpressions.Regex("[0-9]{14}[-+][0-9]{4}")

    ''' <summary>
    ''' The time stamp in a trace file's name (yyyyMMddHHmmss, yyMMddHHmmss, or with a zone offset,
    ''' which is ignored); .bf names are CDR files. Else the file's creation time, or NullDate.
    ''' </summary>
    Public Function GetTimefromFN(File As String) As DateTime
        Try
            If File.ToLower.EndsWith(".bf") Then Return GetCDRFileTime(File)
            For Each d As String In File.Replace("_", ".").Split(".")
                If d.Length = 12 Then d = "20" & d
                If d.Length = 14 And rg_14_digits.Match(d).Success Then Return New Date(d.Substring(0, 4), d.Substring(4, 2), d.Substring(6, 2), d.Substring(8, 2), d.Substring(10, 2), d.Substring(12, 2))
                If d.Length = 20 And device_20T_digits.Match(d).Success Then Return New Date(d.Substring(0, 4), d.Substring(4, 2), d.Substring(6, 2), d.Substring(9, 2), d.Substring(11, 2), d.Substring(13, 2))
                If d.Length = 19 And device_19_offset_digits.Match(d).Success Then Return New Date(d.Substring(0, 4), d.Substring(4, 2), d.Substring(6, 2), d.Substring(8, 2), d.Substring(10, 2), d.Substring(12, 2))
            Next
            If IO.File.Exists(File) Then Return IO.File.GetCreationTime(File)
            Return NullDate
        Catch ex As Exception
            If IO.File.Exists(File) Then Return IO.File.GetCreationTime(File)
            Return NullDate
        End Try
    End Function

    Function GetDateFromPathName(Path As String) As DateTime
        Try
            Dim m As System.Text.RegularExpressions.Match = FileBrokerDateRegex.Match(Path)
            If m.Success Then
                Return New Date(m.Groups(1).Value, m.Groups(2).Value, m.Groups(3).Value)
            End If
            Return NullDate
        Catch ex As Exception
            Log("GetDateFromPathName", ex)
            Return NullDate
        End Try
    End Function

    ''' <summary>
    ''' The yyyy_MM_dd folder second or third from the end of the path; Now when neither is one.
    ''' </summary>
    Function GetDateFromFolderName(s As String) As DateTime
        Try
            Dim m() As String = Split(s, DirSep)
            Dim d As DateTime
            If GetFolderDate(m(m.Length - 2), d) Then Return d
            If GetFolderDate(m(m.Length - 3), d) Then Return d
        Catch ex As Exception
            Log("Error -- Invalid date in folder name=" & s)
        End Try
        Return Now
    End Function

    Public Function toDay(d As DateTime) As DateTime
        Return CDate(Format(d, StdDBDateFormat))
    End Function

    Public Function GetDay(ByVal s As String) As DateTime
        Try
            Return CDate(Format(CDate(s), StdDBDateFormat))
        Catch
            Log("Error -- Can not convert " & s.ToString & " to date")
            Return Now
        End Try
    End Function
    Public Function GetDay(ByVal s As DateTime) As DateTime
        Return CDate(Format(s, StdDBDateFormat))
    End Function

    ''' <summary>
    ''' A CDR file's name holds -yyyyMMddTHHmmss-hhmm; the offset's hours are added.
    ''' </summary>
    Public Function GetCDRFileTime(ByVal FN As String) As DateTime
        Dim s As String = ""
        Try
            FN = IO.Path.GetFileName(FN)
            Dim i As Integer = FN.IndexOf("-2") + 1
            If i < 1 Or FN.Length <= 21 Then Return NullDate
            s = FN.Substring(i, 21)
            If Not s.Substring(8, 1).ToLower.Equals("t") Then Return NullDate
            Dim d As DateTime = New DateTime(s.Substring(0, 4), s.Substring(4, 2), s.Substring(6, 2), s.Substring(9, 2), s.Substring(11, 2), s.Substring(13, 2))
            Dim Hr As Integer = s.Substring(15, 3)
            Return d.AddHours(Hr)
        Catch ex As Exception
            Log("GetCDRDate -- Try to convert " & s & " to a date and could not")
            Return NullDate
        End Try
    End Function

    ''' <summary>
    ''' A CDR field such as 2006-02-14T15:41:33.4-0500 (26 characters exactly).
    ''' </summary>
    Public Function GetCDRDate(ByVal s As String) As DateTime
        Try
            If s.Length <> 26 Then Return NullDate
            If Not s.Substring(10, 1).ToUpper.Equals("T") Then Return NullDate
            Dim d As DateTime = New DateTime(s.Substring(0, 4), s.Substring(5, 2), s.Substring(8, 2), s.Substring(11, 2), s.Substring(14, 2), s.Substring(17, 2))
            Dim ms As Integer = CInt(s.Substring(20, 1)) * 100
            Dim Hr As Integer = s.Substring(21, 3)
            Return d.AddHours(Hr).AddMilliseconds(ms)
        Catch ex As Exception
            Log("GetCDRDate -- Try to convert " & s & " to a date and could not")
            Return NullDate
        End Try
    End Function

End Module
