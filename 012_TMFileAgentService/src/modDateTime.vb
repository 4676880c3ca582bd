' Converts between dates and Integer seconds counted from D_Start, and pulls timestamps out of
' file names, day-folder paths and CDR time strings. Most parsers report failure by returning the
' NullDate sentinel. GetDateFromFolderName and the string overload of GetDay return Now() instead.
' GetTimefromFN passes names ending in .bf to GetCDRFileTime and otherwise scans the name's
' segments for digit timestamps. NumSeconds and ToDate convert in opposite directions around
' D_Start, while ToDay, GetDay and GetQuarter cut a time down to its day or quarter hour.
Option Compare Text

Imports System.Text.RegularExpressions
Imports System.IO

Partial Module modDateTime

    Public Const StdDateFormat As String = "G"
    Public Const LogDateFormat As String = "G"
    Public Const ShortDateFormat As String = "MM-dd HH:mm:ss"
    Public Const StdTimeFormat As String = "MM-dd HH:mm:ss-ffffff"
    Public Const DBDateFormat As String = "yyyy-MM-dd"
    Public Const DBTimeFormat As String = "yyyy-MM-dd HH:mm:ss"
    Public Const FileTimeFormat As String = "yyyyMMddHHmmss"
    Public Const SecFormat As String = "###0.00"
    Public Const FileBrokerDateFormat As String = "yyyy_MM_dd"

    ''' <summary>
    ''' Epoch for NumSeconds and both ToDate overloads, parsed from this string when the module
    ''' initializes.
    ''' </summary>
    Public D_Start As DateTime = "January 1, 1970 00:00:00 GMT"
    ''' <summary>
    ''' Must stay declared after D_Start, because field initializers run in order and NumSeconds
    ''' reads D_Start.
    ''' </summary>
    Private D_Offset As Integer = NumSeconds("January 1, 1970 00:00:00")
    ''' <summary>
    ''' These patterns are unanchored, but GetTimefromFN checks the segment length first, so a match
    ''' covers the whole segment.
    ''' </summary>
    Private rg_14_digits As Regex = New Regex("[0-9]{14}")
    Private device_20T_digits As Regex = New Regex("[0-9]{8}[Tt][0-9]{6}[-+][0-9]{4}")
    Private device_19_offset_digits As Regex = New Regex("[0-9]{14}[-+][0-9]{4}")

    ''' <summary>
    ''' The greedy .* makes the last yyyy_MM_dd in the path win when there is more than one.
    ''' </summary>
    Public FileBrokerDateRegex As Regex = New Regex(".*([0-9]{4})_([0-9]{2})_([0-9]{2})")

    ''' <summary>
    ''' Failure sentinel that callers compare against.
    ''' </summary>
    Public Const NullDate As Date = #1/1/1980#

    ''' <summary>
    ''' If the second count overflows CInt, the catch logs the error and returns the seconds for
    ''' Now() instead.
    ''' </summary>
    Public Function NumSeconds(ByVal [Date] As DateTime) As Integer
        Try
            Dim D1 As Long = DateDiff(DateInterval.Second, D_Start, [Date])
            Return CInt(D1)
        Catch ex As Exception
            Log("Error -- NumSeconds Unable to Convert Date date=" & [Date].ToString)
            Return NumSeconds(Now())
        End Try
    End Function
    Public Function GetTimefromFN(ByVal File As String) As DateTime
        Try
            If File.ToLower.EndsWith(".bf") Then
                Return GetCDRFileTime(File)
            End If
            ' Underscores become dots, so both act as segment separators; a sign before an offset
            ' does not split a segment.
            Dim File14 As String = File.Replace("_", ".")
            For Each seg As String In File14.Split(New Char() {"."c})
                ' A 12-digit segment gets the century prefix 20, making it 14 digits.
                If seg.Length = 12 Then
                    seg = "20" & seg
                End If
                If seg.Length = 14 And rg_14_digits.Match(seg).Success Then
                    Dim dt14 As New DateTime(CInt(seg.Substring(0, 4)), CInt(seg.Substring(4, 2)), CInt(seg.Substring(6, 2)), CInt(seg.Substring(8, 2)), CInt(seg.Substring(10, 2)), CInt(seg.Substring(12, 2)))
                    Return dt14
                ElseIf seg.Length = 20 And device_20T_digits.Match(seg).Success Then
                    ' In yyyyMMddTHHmmss±zzzz the T sits at index 8, so the time is read from
                    ' index 9; the offset is ignored.
                    Dim dt20 As New DateTime(CInt(seg.Substring(0, 4)), CInt(seg.Substring(4, 2)), CInt(seg.Substring(6, 2)), CInt(seg.Substring(9, 2)), CInt(seg.Substring(11, 2)), CInt(seg.Substring(13, 2)))
                    Return dt20
                ElseIf seg.Length = 19 And device_19_offset_digits.Match(seg).Success Then
                    ' Same as the 14-digit case; the ±zzzz offset after the digits is ignored.
                    Dim dt20 As New DateTime(CInt(seg.Substring(0, 4)), CInt(seg.Substring(4, 2)), CInt(seg.Substring(6, 2)), CInt(seg.Substring(8, 2)), CInt(seg.Substring(10, 2)), CInt(seg.Substring(12, 2)))
                    Return dt20
                End If
            Next
            ' Reached when no segment matches. An impossible value such as month 13 throws and
            ' also ends in NullDate.
            Return NullDate
        Catch ex As Exception
            Return NullDate
        End Try
    End Function
    ' Return a date from the name of the folder in the path - returns Now() if one could not be found
    Public Function GetDateFromFolderName(ByVal s As String) As Date
        Dim D As Date
        Try
            ' Tries the parent folder and then the grandparent. A path too short for the index
            ' throws, which is logged, and the function returns Now().
            Dim Segs() As String = Split(s, DirSep)
            If GetFolderDate(Segs(Segs.Length - 2), D) Then
                Return D
            ElseIf GetFolderDate(Segs(Segs.Length - 3), D) Then
                Return D
            End If
        Catch ex As Exception
            Log("Error -- Invalid date in folder name=" & s)
        End Try
        Return Now()
    End Function
    ' True when the folder name is a day folder (yyyy_MM_dd), whose date is then put in D
    Public Function GetFolderDate(ByVal s As String, ByRef D As Date) As Boolean
        ' Exact invariant-culture parse, so extra characters or other separators make it return
        ' False.
        Return Date.TryParseExact(s, FileBrokerDateFormat, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, D)
    End Function
    ' Return a date from the name of the path - returns NullDate if one could not be found
    Public Function GetDateFromPathName(ByVal Path As String) As Date
        Try
            Dim m As Match = FileBrokerDateRegex.Match(Path)
            If (m.Success) Then
                Dim ModDate As New Date(CInt(m.Groups(1).Value), CInt(m.Groups(2).Value), CInt(m.Groups(3).Value))
                Return ModDate
            End If
            Return NullDate
        Catch ex As Exception
            Log("GetDateFromPathName", ex, "")
            Return NullDate
        End Try
    End Function
    Public Function ToDay(ByVal d As DateTime) As DateTime
        ' Format yields a yyyy-MM-dd string, which implicit conversion back to DateTime reads as
        ' midnight of that day.
        Return Format(d, DBDateFormat)
    End Function

    Public Function GetDay(ByVal s As String) As DateTime
        Try
            ' The string is parsed with the current culture; if it cannot be read, the result is
            ' Now(), not NullDate.
            Return Format(CType(s, Date), DBDateFormat)
        Catch ex As Exception
            Log("Error -- Can not convert " & s.ToString & " to date")
            Return Now()
        End Try
    End Function
    Public Function GetDay(ByVal s As DateTime) As DateTime
        Return Format(s, DBDateFormat)
    End Function

    Public Function GetQuarter(ByVal d As DateTime) As DateTime
        ' Integer division floors the minute, so 37 becomes 37\15*15 = 30; seconds and fractions
        ' are dropped.
        Return New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute \ 15 * 15, 0)
    End Function
    ' get the date and hour of the CDR from a filename
    Public Function GetCDRFileTime(ByVal FN As String) As DateTime
        Dim s As String = ""
        Try
            FN = System.IO.Path.GetFileName(FN)
            ' Looks for the first "-2" as the start of a year. Pos is the index just after the
            ' hyphen and is 0 when nothing is found.
            Dim Pos As Integer = FN.IndexOf("-2") + 1
            If Pos < 1 Or FN.Length <= 21 Then Return NullDate

            ' Layout: date at 0-7, T at 8, HHmmss at 9-14, a signed 3-character hour count at
            ' 15-17. A Substring past the end is caught below.
            s = FN.Substring(Pos, 21)
            If Not s.Substring(8, 1).ToLower.Equals("t") Then Return NullDate

            Dim d As New DateTime(CInt(s.Substring(0, 4)), CInt(s.Substring(4, 2)), CInt(s.Substring(6, 2)), _
                                  CInt(s.Substring(9, 2)), CInt(s.Substring(11, 2)), CInt(s.Substring(13, 2)))
            Dim h As Integer = CInt(s.Substring(15, 3))
            ' For example, "-05" in the hour field gives AddHours(-5).
            Return d.AddHours(h)
        Catch ex As Exception
            Log("GetCDRDate -- Try to convert " & s & " to a date and could not")
            Return NullDate
        End Try
    End Function

    Public Function GetCDRDate(ByVal s As String) As DateTime
        Try
            ' Expected layout: yyyy-MM-ddTHH:mm:ss, then one separator, one tenths digit at 20,
            ' and signed hours at 21-23.
            If s.Length <> 26 Then Return NullDate
            If Not s.Substring(10, 1).ToUpper.Equals("T") Then Return NullDate
            Dim d As New DateTime(CInt(s.Substring(0, 4)), CInt(s.Substring(5, 2)), CInt(s.Substring(8, 2)), _
                                  CInt(s.Substring(11, 2)), CInt(s.Substring(14, 2)), CInt(s.Substring(17, 2)))
            ' A single tenths digit of 7 gives 700 ms.
            Dim UsecMilli As Integer = CInt(s.Substring(20, 1)) * 100
            Dim Hours As Integer = CInt(s.Substring(21, 3))
            Return d.AddHours(Hours).AddMilliseconds(UsecMilli)
        Catch ex As Exception
            Log("GetCDRDate -- Try to convert " & s & " to a date and could not")
            Return NullDate
        End Try

    End Function

    Public Function ToDate(ByVal Seconds As Integer, ByVal USec As Integer) As DateTime
        Dim D1 As DateTime = DateAdd(DateInterval.Second, CDbl(Seconds), D_Start)
        ' Microseconds become fractional milliseconds, so 1500 gives 1.5.
        Dim Milli As Double = USec / 1000
        D1 = D1.AddMilliseconds(Milli)
        Return D1
    End Function

    Public Function ToDate(ByVal Seconds As Integer) As DateTime
        ' Reverses NumSeconds for whole seconds.
        Return DateAdd(DateInterval.Second, CDbl(Seconds), D_Start)
    End Function


End Module
