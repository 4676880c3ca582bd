' Parses timestamps out of file names, folder paths and log-line prefixes in several layouts, and
' formats durations as text. The shared format strings and the NullDate sentinel are used by every
' parser: most parsers log their failure and return NullDate, but GetDateFromFolderName and the
' string GetDay fall back to Now. The Boolean GetWebClientDate returns False without logging.
' GetTimefromFN hands ".bf" names to GetCDRFileTime and otherwise falls back to the file's
' creation time.
Option Compare Text
Module modDateTime
    Public Const StdDateFormat As String = "MM-dd-yy HH:mm:ss"
    Public Const StdDateFormatwithUsec As String = StdDateFormat & "-fff"
    Public Const StdLogDateFormat As String = "G"
    Public Const StdShortDateFormat As String = "MM-dd HH:mm:ss"
    Public Const StdTimeFormat As String = StdShortDateFormat & "-ffffff"
    Public Const StdDBDateFormat As String = "yyyy-MM-dd"
    Public Const StdDBTimeFormat As String = StdDBDateFormat & " HH:mm:ss"
    Public Const StdFileTimeFormat As String = "yyyyMMddHHmmss"
    Public Const StdSecFormat As String = "###0.00"
    Public Const StdFileBrokerDateFormat = "yyyy_MM_dd"
    ''' <summary>
    ''' The leading greedy ".*" makes a path with several yyyy_MM_dd parts match the last one, e.g.
    ''' "2020_01_02\x_2021_03_04" gives 2021, 03, 04.
    ''' </summary>
    Public FileBrokerDateRegex As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex(".*([0-9]{4})_([0-9]{2})_([0-9]{2})")
    ''' <summary>
    ''' Sentinel date returned by the parsers when a value cannot be converted.
    ''' </summary>
    Public Const NullDate As DateTime = #1/1/1980#
    Public Const MaxDate As DateTime = #1/1/2100#
    Private D_Offset As Integer = modAnalyzeCAP.NumSeconds("January 1, 1970 00:00:00")
    ''' <summary>
    ''' The three patterns are unanchored, but callers first check the token length (14, 20 or 19),
    ''' so a match must cover the whole token.
    ''' </summary>
    Private rg_14_digits As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("[0-9]{14}")
    Private device_20T_digits As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("[0-9]{8}[Tt][0-9]{6}[-+][0-9]{4}")
    Private device_19_offset_digits As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("[0-9]{14}[-+][0-9]{4}")
    Private c_DateChars_WC() As Char = {"-", "/", " ", ":", "."c, ","c}
    Private c_DateChars_SYMP() As Char = {"-", " ", ":"c, ","c}
    Private XprDataChrs() As Char = {":", "."}
    ''' <summary>
    ''' Each "." or "_" separated token of the name is tried in turn. "log_20210304153000.txt"
    ''' yields 2021-03-04 15:30:00.
    ''' </summary>
    Public Function GetTimefromFN(File As String) As DateTime
        Try
            If File.ToLower.EndsWith(".bf") Then Return GetCDRFileTime(File)
            Dim d As String
            For Each d In File.Replace("_", ".").Split(".")
                ' A 12-character token is taken as a two-digit year and gets the "20" century, so
                ' "210304153000" becomes 2021-03-04 15:30:00.
                If d.Length = 12 Then d = "20" & d
                If d.Length = 14 And rg_14_digits.Match(d).Success Then Return New Date(d.Substring(0, 4), d.Substring(4, 2), d.Substring(6, 2), d.Substring(8, 2), d.Substring(10, 2), d.Substring(12, 2))
                ' For "20210304T153000-0500" the time is read after the "T" at index 8, and the
                ' trailing offset is ignored.
                If d.Length = 20 And device_20T_digits.Match(d).Success Then Return New Date(d.Substring(0, 4), d.Substring(4, 2), d.Substring(6, 2), d.Substring(9, 2), d.Substring(11, 2), d.Substring(13, 2))
                ' The "+hhmm" or "-hhmm" suffix is ignored here as well.
                If d.Length = 19 And device_19_offset_digits.Match(d).Success Then Return New Date(d.Substring(0, 4), d.Substring(4, 2), d.Substring(6, 2), d.Substring(8, 2), d.Substring(10, 2), d.Substring(12, 2))
            Next
            ' No token matched, so the file's creation time is used when the file exists.
            If IO.File.Exists(File) Then Return IO.File.GetCreationTime(File)
            Return NullDate
        Catch ex As Exception
            ' An impossible value such as month 13 throws in the Date constructor and falls back
            ' the same way.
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
    ''' Looks for a date in the second-to-last path part, then in the third-to-last one;
    ''' GetFolderDate reports success and sets d by reference.
    ''' </summary>
    Function GetDateFromFolderName(s As String) As DateTime
        Try
            Dim m() As String = Split(s, DirSep)
            Dim d As DateTime
            If GetFolderDate(m(m.Length - 2), d) Then Return d
            If GetFolderDate(m(m.Length - 3), d) Then Return d
        Catch ex As Exception
            ' A path with too few parts ends up here through an index error.
            Log("Error -- Invalid date in folder name=" & s)
        End Try
        ' Unlike most parsers here, failure returns the current time rather than NullDate.
        Return Now
    End Function
    ''' <summary>
    ''' Formatting to "yyyy-MM-dd" and converting back drops the time part, leaving midnight of the
    ''' same day.
    ''' </summary>
    Public Function toDay(d As DateTime) As DateTime
        Return CDate(Format(d, StdDBDateFormat))
    End Function

    Public Function GetDay(ByVal s As String) As DateTime
        Try
            ' CDate parses by the current culture before the time part is dropped.
            Return CDate(Format(CDate(s), StdDBDateFormat))
        Catch
            Log("Error -- Can not convert " & s.ToString & " to date")
            ' The fallback Now keeps its time of day and is not cut to midnight.
            Return Now
        End Try
    End Function
    Public Function GetDay(ByVal s As DateTime) As DateTime
        Return CDate(Format(s, StdDBDateFormat))
    End Function

    Public Function GetQuarter(ByVal d As DateTime) As DateTime
        ' Rounds down to the start of the quarter hour and drops seconds and milliseconds, so
        ' 10:44:59 becomes 10:30:00.
        Return New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute \ 15 * 15, 0)
    End Function

    Public Function GetCDRFileTime(ByVal FN As String) As DateTime
        Dim s As String = ""
        Try
            FN = IO.Path.GetFileName(FN) ' remove path
            Dim i As Integer
            ' i is the index of the "2" that follows the first "-2", which is where the year
            ' starts.
            i = FN.IndexOf("-2") + 1
            If i < 1 Or FN.Length <= 21 Then Return NullDate
            s = FN.Substring(i, 21)
            If Not s.Substring(8, 1).ToLower.Equals("t") Then Return NullDate
            ' The stamp is read as yyyyMMdd, then "T" at index 8, then HHmmss at indexes 9 to 14.
            Dim d As DateTime = New DateTime(s.Substring(0, 4), s.Substring(4, 2), s.Substring(6, 2), s.Substring(9, 2), s.Substring(11, 2), s.Substring(13, 2))
            ' The signed three-character hour offset, e.g. "-05", is added to the time, so
            ' 15:41:33 with "-05" gives 10:41:33. Offset minutes are ignored.
            Dim Hr As Integer = s.Substring(15, 3)
            Return d.AddHours(Hr)
        Catch ex As Exception
            Log("GetCDRDate -- Try to convert " & s & " to a date and could not")
            Return NullDate
        End Try
    End Function
    Public Function GetIXLARIADate(s As String, Year As Integer) As DateTime
        Try
            Dim d As DateTime
            Dim itms() As String
            Dim spr() As Char = {"-", " ", ":"c}
            itms = s.Split(spr)
            ' The year comes from the caller. Tokens are month, day, hour, minute and second.
            d = New DateTime(Year, itms(0), itms(1), itms(2), itms(3), itms(4))
            ' The sixth token is multiplied by 10, so "27" adds 270 ms.
            d = d.AddMilliseconds(CInt(itms(5)) * 10)
            Return d
        Catch ex As Exception
            Log("GetSymphoniaDate -- Try to convert " & s & " to a date and could not")
            Return NullDate
        End Try
    End Function
    Public Function GetSymphoniaFileDate(s As String) As DateTime
        ' File='_2011-02-014_15-32_43_2704.do'
        Try
            Dim d As DateTime
            Dim itms() As String
            Dim spr() As Char = {"-", "_"}
            itms = s.Split(spr)
            ' Tokens 1 to 3 give the date, tokens 5 and 6 the hour and minute, token 8 the seconds
            ' and token 9 the milliseconds. A missing token or a non-numeric one throws and
            ' returns NullDate.
            d = New DateTime(itms(1), itms(2), itms(3), itms(5), itms(6), itms(8))
            d = d.AddMilliseconds(CInt(itms(9)))
            Return d
        Catch ex As Exception
            Log("GetSymphoniaFileDate -- Try to convert " & s & " to a date and could not")
            Return NullDate
        End Try
    End Function
    Public Function GetSymphoniaFileDateV6(s As String) As DateTime
        ' File='..\dail_setup\data\lb43565_2021.12.25_23.22.46.log'
        Try
            Dim d As DateTime
            Dim date_strings() As String = s.Split("_"c)
            ' A compact yyyyMMddHHmmss token that starts with "20" wins. Non-digits in it throw,
            ' so the dotted form below is not tried.
            For i As Integer = 0 To date_strings.Length - 1
                Dim ds As String = date_strings(i)
                If ds.Length = 14 And ds.StartsWith("20") Then Return New Date(ds.Substring(0, 4), ds.Substring(4, 2), ds.Substring(6, 2), ds.Substring(8, 2), ds.Substring(10, 2), ds.Substring(12, 2))
            Next
            ' For "lb43565_2021.12.25_23.22.46.log" the second token gives 2021, 12, 25 and the
            ' third gives 23, 22, 46. The trailing "log" piece is not used.
            Dim d_s() As String = date_strings(1).Split("."c)
            Dim t_s() As String = date_strings(2).Split("."c)
            d = New Date(d_s(0), d_s(1), d_s(2), t_s(0), t_s(1), t_s(2))
            Return d
        Catch ex As Exception
            Log("GetSymphoniaFileDateV6 -- Try to convert " & s & " to a date and could not")
            Return NullDate
        End Try
    End Function
    Public Function GetWebClientDate(s As String, Year As Integer, ByRef [Date] As DateTime) As Boolean
        Try
            ' The result goes into the ByRef argument. Any failure returns False, logs nothing and
            ' leaves that argument unchanged.
            If Not isNumber(s, 2) Then Return False
            Dim spr() As Char = {"-", "/", " ", ":", "."c, ","c}
            ' A leading four-digit year and its separator are cut off, and the caller's Year is
            ' used instead. "2021-03-04 15:30:00.123" becomes "03-04 15:30:00.123", which gives
            ' March 4 15:30:00 plus 123 ms.
            If s.StartsWith("20") Then s = s.Substring(5)
            Dim itms() As String = s.Split(spr, 8)
            Dim d As New DateTime(Year, itms(0), itms(1), itms(2), itms(3), itms(4))
            d = d.AddMilliseconds(CInt(itms(5)))
            [Date] = d
            Return True
        Catch
            Return False
        End Try
    End Function
    Public Function GetWebClientDate(s As String, Year As Integer) As DateTime
        Try
            If Not isNumber(s, 2) Then Return NullDate
            If s.StartsWith("20") Then s = s.Substring(5)
            ' Same parsing as the Boolean overload, but the split has no part limit and failure
            ' returns NullDate.
            Dim itms() As String = s.Split(c_DateChars_WC)
            Dim d As New DateTime(Year, itms(0), itms(1), itms(2), itms(3), itms(4))
            d = d.AddMilliseconds(CInt(itms(5)))
            Return d
        Catch ex As Exception
            Log("GetWebClientDate (year) -- Try to convert " & s & " to a date and could not")
            Return NullDate
        End Try
    End Function
    Public Function GetSymphoniaLogDate(s As String, FileDate As DateTime) As DateTime
        Try
            Dim itms() As String = s.Split(c_DateChars_SYMP)
            If Not IsNumeric(itms(0)) Or itms.Length < 3 Then Return NullDate
            If Not IsNumeric(itms(1)) Then Return NullDate
            Dim Month As Integer = itms(0)
            ' Seven or more tokens with a first token from 2010 to 2098 is a full stamp, as in
            ' "2021-03-04 15:30:00,123". Otherwise the first token is the hour.
            If itms.Length > 6 And Month >= 2010 And Month < 2099 Then
                Dim Year As Integer = itms(0)
                Month = itms(1)
                Dim Day As Integer = itms(2)
                Dim Hour As Integer = itms(3)
                Dim Min As Integer = itms(4)
                Dim Sec As Integer = itms(5)
                Dim d As DateTime = New DateTime(Year, Month, Day, Hour, Min, Sec)
                d = d.AddMilliseconds(CInt(itms(6)))
                Return d
            Else
                ' A time-only line such as "15:30:00,123" takes its date from FileDate. It needs a
                ' fourth token for the milliseconds, or it ends in NullDate.
                Dim d As DateTime = New DateTime(FileDate.Year, FileDate.Month, FileDate.Day, itms(0), itms(1), itms(2))
                d = d.AddMilliseconds(CInt(itms(3)))
                Return d
            End If
        Catch ex As Exception
            Log("Error -- GetSymphoniaLogDate Tried to convert " & s & " to a date and could not")
            Return NullDate
        End Try
    End Function
    ''' <summary>
    ''' Convert time stamp to date. I.E. '06:43:43.40' -> DateTime and Millisecond
    ''' </summary>
    ''' <param name="FileDate">Date to use for date.</param>
    Public Function GetXressionsLogDate(s As String, FileDate As DateTime) As DateTime
        Try
            ' "06:43:43.40" splits into hour, minute, second and fraction. Fewer than four parts
            ' returns NullDate.
            Dim itms() As String = s.Split(XprDataChrs)
            If (Not IsNumeric(itms(0)) Or itms.Length < 4) Then Return NullDate
            Dim d As DateTime = New DateTime(FileDate.Year, FileDate.Month, FileDate.Day, itms(0), itms(1), itms(2))
            ' The fraction is read as a decimal fraction of a second, so "06:43:43.40" adds 400
            ' ms.
            d = d.AddMilliseconds(CInt(itms(3).PadRight(3, "0"c).Substring(0, 3)))
            Return d
        Catch ex As Exception
            Log("Error -- GetSymphoniaLogDate Tried to convert " & s & " to a date and could not")
            Return NullDate
        End Try
    End Function

    Public Function GetCDRDate(ByVal s As String) As DateTime
        ' 2006-02-14T15:41:33-0500
        Try
            ' The layout is "2006-02-14T15:41:33.4-0500", which is exactly 26 characters. It gives
            ' 10:41:33.400 after the -05 hour offset is added.
            If s.Length <> 26 Then Return NullDate
            If Not s.Substring(10, 1).ToUpper.Equals("T") Then Return NullDate
            Dim d As DateTime = New DateTime(s.Substring(0, 4), s.Substring(5, 2), s.Substring(8, 2), s.Substring(11, 2), s.Substring(14, 2), s.Substring(17, 2))
            ' Only the single digit after the seconds is read, as tenths of a second.
            Dim ms As Integer = CInt(s.Substring(20, 1)) * 100
            Dim Hr As Integer = s.Substring(21, 3)
            Return d.AddHours(Hr).AddMilliseconds(ms)
        Catch ex As Exception
            Log("GetCDRDate -- Try to convert " & s & " to a date and could not")
            Return NullDate
        End Try
    End Function

    Public Function Duration(ByVal Seconds As Double) As String
        If Seconds < 0 Then Seconds = 0
        ' The cap of 999 days keeps the day field at three digits. Values above it show as zero.
        If Seconds > (999& * 24& * 60& * 60& * 1&) Then Seconds = 0
        ' Output is "ddd hh:mm:ss", e.g. 90061 seconds gives "001 01:01:01".
        Return String.Format("{0:000} {1:00}:{2:00}:{3:00}", Seconds \ (60 * 60 * 24), (Seconds \ (60 * 60)) Mod 24, (CLng(Seconds) Mod 3600) \ 60, Seconds Mod 60)
    End Function

    Public Function Duration(ByVal StartSec As Integer, ByVal LastSec As Integer, ByVal Batch As clsBatchforLogs, ByVal CallID As String) As String
        ' A start of 0 is treated as no start time and gives a zero duration.
        If StartSec = 0 Then Return "00:00:00"
        Dim Dur As Integer = LastSec - StartSec
        If Dur < 0 Then
            Log("Warning -- Duration is negative for Start=" & ToDate(StartSec) & " " & CallID & DumpBatch(Batch))
            Dur = Math.Abs(Dur)
        End If
        ' Hours are not wrapped into days, so 3725 seconds gives "01:02:05" and 100000 seconds
        ' gives "27:46:40".
        Dim sDur As String = String.Format("{0:00}:{1:00}:{2:00}", Dur \ 3600, (Dur Mod 3600) \ 60, Dur Mod 60)
        ' The string only grows past 10 characters once the hours reach five digits (10000 or
        ' more), and then it is cut to its first 10 characters.
        If sDur.Length > 10 Then
            Log("Warning -- Duration is longer than 10 char dur=" + sDur)
            sDur = Mid(sDur, 1, 10)
        End If
        Return sDur
    End Function

    Function JoinDates(days As List(Of DateTime)) As String
        Dim s As String = ""
        For Each d As DateTime In days
            ' Each date uses the default date-to-string conversion, and ", " is appended after
            ' each one. RemoveLast(2) is then applied to the result.
            s &= d & ", "
        Next
        Return s.RemoveLast(2)
    End Function


End Module
