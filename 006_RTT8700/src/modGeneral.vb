Option Compare Text
Option Explicit On

Imports System.IO

''' <summary>
''' The program's globals and helpers. SaveFormParms, RestoreFormParms, Ver (Version there),
''' Dump(String), GetSubstr, RemoveLast, Clean, Delay (seconds there), MultipleInstances and Swap
''' (String there) are taken from 013's modGeneral; ToDate and NumSeconds from 013's modAnalyzeCAP;
''' GetDay from 002's modDateTime. The rest is this program's own.
''' </summary>
Module modGeneral

    Public Lg As clsLogger
    Public LogForm As frmMain
    Public LogOpts As Hashtable
    Public AppName As String = IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath)
    Public LogPath As String = My.Application.Info.DirectoryPath & "\logs"
    Public OptionsPath As String = My.Application.Info.DirectoryPath
    Public MainStatusDisplay As New clsStatusDisp
    Public PC_CPU_Usage As String = ""
    Public AbortFlag As Boolean = False
    Public StdDBDateFormat As String = "yyyy-MM-dd"
    Private D_Start As Date = CDate("January 1, 1970 00:00:00 GMT")

#Region "Options"

    ''' <summary>
    ''' A registry section as name/value pairs; an empty table when nothing is saved.
    ''' </summary>
    Public Function GetOptions(ByVal Section As String) As Hashtable
        Dim ht As New Hashtable
        Dim all(,) As String = GetAllSettings(AppName, Section)
        If all IsNot Nothing Then
            For i As Integer = 0 To all.GetUpperBound(0)
                ht(all(i, 0)) = all(i, 1)
            Next
        End If
        Return ht
    End Function

    ''' <summary>
    ''' Replaces the registry section by the table's entries.
    ''' </summary>
    Public Sub SaveOptions(ByVal ht As Hashtable, ByVal Section As String)
        Try
            DeleteSetting(AppName, Section)
        Catch
        End Try
        For Each de As DictionaryEntry In ht
            SaveSetting(AppName, Section, de.Key.ToString, CStr(de.Value))
        Next
    End Sub

    ''' <summary>
    ''' By name: the value saved under Text. By value: the value equal to Text. "" when none.
    ''' </summary>
    Public Function CheckOption(ByVal Section As String, ByVal Text As String, ByVal byValue As Boolean) As String
        For Each de As DictionaryEntry In GetOptions(Section)
            If byValue And CStr(de.Value) = Text Then Return CStr(de.Value)
            If Not byValue And de.Key.ToString = Text Then Return CStr(de.Value)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The default of every option on frmOptions; the capture directory is LogPath.
    ''' </summary>
    Public Sub SetDefaultstoStartUpwithPath(ByVal ht As Hashtable)
        ht("txtCaptureDirectory") = LogPath
        ht("chkNextMegabytes") = "True"
        ht("txtNextFileMegs") = "10"
        ht("chkNextFileMinutes") = "False"
        ht("txtNextFileMinutes") = "60"
        ht("chkRingBuffer") = "False"
        ht("txtRingFiles") = "10"
        ht("txtMaxLoggingSize") = "0"
        ht("chkDisplayDebugs") = "False"
        ht("chkDisplayMessages") = "False"
        ht("txtStatusSeconds") = "240"
        ht("txtTimeOffset") = "0"
    End Sub

    ''' <summary>
    ''' Sets each check box and text box inside ctl that is named in the table.
    ''' </summary>
    Public Sub HTtoControls(ByVal ht As Hashtable, ByVal ctl As Control)
        For Each c As Control In ctl.Controls
            If ht.ContainsKey(c.Name) Then
                If TypeOf c Is CheckBox Then CType(c, CheckBox).Checked = CBool(ht(c.Name))
                If TypeOf c Is TextBox Then c.Text = CStr(ht(c.Name))
            End If
            HTtoControls(ht, c)
        Next
    End Sub

    ''' <summary>
    ''' Puts each check box and text box inside ctl into the table under its name.
    ''' </summary>
    Public Sub ControlstoHT(ByVal ht As Hashtable, ByVal ctl As Control)
        For Each c As Control In ctl.Controls
            If TypeOf c Is CheckBox Then ht(c.Name) = CType(c, CheckBox).Checked.ToString
            If TypeOf c Is TextBox Then ht(c.Name) = c.Text
            ControlstoHT(ht, c)
        Next
    End Sub

    Public Function ParmStr(ByVal Name As String, ByVal ht As Hashtable, ByVal [Default] As String) As String
        If ht Is Nothing OrElse ht(Name) Is Nothing OrElse CStr(ht(Name)) = "" Then Return [Default]
        Return CStr(ht(Name))
    End Function

    Public Function ParmInt(ByVal Name As String, ByVal ht As Hashtable, ByVal [Default] As Integer) As Integer
        Dim s As String = ParmStr(Name, ht, "")
        If Not IsNumeric(s) Then Return [Default]
        Return CInt(s)
    End Function

    Public Function ParmBool(ByVal Name As String, ByVal ht As Hashtable, ByVal [Default] As Boolean) As Boolean
        Try
            Return CBool(ParmStr(Name, ht, [Default].ToString))
        Catch
            Return [Default]
        End Try
    End Function

    Public Sub SaveFormParms(ByVal frm As Form, Optional ByVal Name As String = "")
        If Name = "" Then
            Name = frm.Name
        End If

        If frm.WindowState = FormWindowState.Normal Then
            SaveSetting(AppName, Name, "Width", CStr(frm.Width))
            SaveSetting(AppName, Name, "Height", CStr(frm.Height))
            SaveSetting(AppName, Name, "Top", CStr(frm.Top))
            SaveSetting(AppName, Name, "Left", CStr(frm.Left))
        End If
    End Sub

    Public Sub RestoreFormParms(ByVal frm As Form, Optional ByVal Name As String = "")
        If Name = "" Then
            Name = frm.Name
        End If
        With frm
            Try
                .Width = CInt(GetSetting(AppName, Name, "Width", "500"))
                .Height = CInt(GetSetting(AppName, Name, "Height", "500"))
                .Top = CInt(GetSetting(AppName, Name, "Top", "0"))
                .Left = CInt(GetSetting(AppName, Name, "Left", "0"))
            Catch te As Exception
                .Width = 500
                .Height = 500
                .Top = 0
                .Left = 0
            End Try
        End With
    End Sub

    Public Function MultipleInstances(ByVal Form As Form) As Boolean
        If Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1 Then Return True
        Return False
    End Function

    Public Function Ver() As String
        Dim v As Version = My.Application.Info.Version
        Return v.Major & "." & v.Minor & "." & v.Build & "-" & v.Revision
    End Function

    ''' <summary>
    ''' Pumps messages while waiting.
    ''' </summary>
    Public Sub Delay(ByVal MilliSec As Double)
        Dim EndTime As DateTime = Now()
        EndTime = EndTime.AddMilliseconds(MilliSec)
        While EndTime > Now()
            My.Application.DoEvents()
        End While
    End Sub

#End Region

#Region "Strings"

    Public Function GetSubstr(ByVal s As String, ByVal StartStr As String, ByVal EndStr As String) As String
        Dim SPos As Integer = InStr(s, StartStr, CompareMethod.Text)
        If SPos = 0 Then
            Return ""
        End If
        SPos = SPos + StartStr.Length
        If EndStr = "" Then
            Return Mid(s, SPos)
        End If
        Dim EPos As Integer = InStr(SPos, s, EndStr)
        If EPos = 0 Then
            Return ""
        End If
        Return Mid(s, SPos, EPos - SPos)
    End Function

    ''' <summary>
    ''' The text between the Nth StartStr and the EndStr after it; Default when either is missing.
    ''' </summary>
    Public Function SubStr(ByVal s As String, ByVal StartStr As String, ByVal EndStr As String, ByVal N As Integer, ByVal [Default] As String) As String
        Dim pos As Integer = 0
        For i As Integer = 1 To N
            pos = InStr(pos + 1, s, StartStr, CompareMethod.Text)
            If pos = 0 Then Return [Default]
        Next
        Dim r As String = GetSubstr(Mid(s, pos), StartStr, EndStr)
        If r = "" Then Return [Default]
        Return r
    End Function

    ''' <summary>
    ''' The text after the Nth StartStr; Default when it is missing.
    ''' </summary>
    Public Function SubStr(ByVal s As String, ByVal StartStr As String, ByVal N As Integer, ByVal [Default] As String) As String
        Return SubStr(s, StartStr, "", N, [Default])
    End Function

    Public Function RemoveLast(ByVal s As String, ByVal Number As Integer) As String
        If s.Length < Number Then Return ""
        Return s.Substring(0, s.Length - Number)
    End Function

    Public Function Clean(ByVal s As String) As String
        Dim ret As String = ""
        For Each C As Char In s.ToCharArray
            Select Case C
                Case "A" To "Z", "a" To "z"
                Case "0" To "9"
                Case "-", "+", "(", ")", "<", ">", " "
                Case Else
                    Continue For
            End Select
            ret &= C
        Next
        Return ret
    End Function

    ''' <summary>
    ''' The name without spaces, control characters and characters a file name may not hold.
    ''' </summary>
    Public Function CleanName(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder
        For Each c As Char In s.ToCharArray
            If c >= " "c AndAlso "\/:*?""<>| ".IndexOf(c) < 0 Then sb.Append(c)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The text without control characters (NUL padding, line breaks), for one log line.
    ''' </summary>
    Public Function FixStr(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder
        For Each c As Char In s.ToCharArray
            If AscW(c) >= 32 Then sb.Append(c)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The number of leading characters the two strings share.
    ''' </summary>
    Public Function StrCompareCount(ByVal a As String, ByVal b As String) As Integer
        Dim i As Integer = 0
        Do While i < a.Length AndAlso i < b.Length AndAlso a.Chars(i) = b.Chars(i)
            i += 1
        Loop
        Return i
    End Function

    Public Sub Swap(ByRef s1 As UInteger, ByRef s2 As UInteger)
        Dim tmp As UInteger = s1
        s1 = s2
        s2 = tmp
    End Sub

#End Region

#Region "Hex and dumps"

    Public Function Dump(ByVal s As String, Optional ByVal PAD As Boolean = False) As String
        Dim result As String = ""
        Dim TextResult As String = ""
        For Each C As Char In s.ToCharArray
            result &= Right("0" & Hex(Asc(C)), 2) & " "
            If C < " " Or C >= Chr(127) Then
                TextResult &= "."
            Else
                TextResult &= C
            End If
        Next
        If PAD And result.Length < 48 Then result &= Space(48 - result.Length)
        result &= TextResult
        Return result
    End Function

    Public Function Dump(ByVal ar() As Byte) As String
        Return Dump(ar, 0, ar.Length)
    End Function

    Public Function Dump(ByVal ar() As Byte, ByVal Start As Integer, ByVal Length As Integer) As String
        Return Dump(ArtoStr(ar, Start, Math.Max(0, Math.Min(Length, ar.Length - Start))))
    End Function

    ''' <summary>
    ''' Two hex digits a character, e.g. "0802" for Chr(8) &amp; Chr(2).
    ''' </summary>
    Public Function StrtoHex(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder
        For Each c As Char In s.ToCharArray
            sb.Append(Right("0" & Hex(Asc(c)), 2))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' One character a pair of hex digits, through Chr so that StrToByte gives the bytes back.
    ''' </summary>
    Public Function HextoStr(ByVal hex As String) As String
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To hex.Length - 2 Step 2
            sb.Append(Chr(CInt("&H" & hex.Substring(i, 2))))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The hex digits of a spaced hex string, as WriteHex takes them.
    ''' </summary>
    Public Function Build(ByVal hex As String) As String
        Return hex.Replace(" ", "")
    End Function

    Public Sub WriteHex(ByVal st As Stream, ByVal hex As String)
        Dim ar(hex.Length \ 2 - 1) As Byte
        BuildAr(ar, 0, hex)
        st.Write(ar, 0, ar.Length)
    End Sub

#End Region

#Region "Time"

    Public Function ToDate(ByVal Seconds As Integer) As Date
        Return DateAdd(DateInterval.Second, Seconds, D_Start)
    End Function

    Public Function NumSeconds(ByVal [Date] As String) As Integer
        Dim D2 As Date
        Try
            If [Date].Trim = "" Then Return NumSeconds(Now)
            D2 = CDate([Date])
            Dim NumSec As Long
            NumSec = DateDiff(DateInterval.Second, D_Start, D2)
            Return CInt(NumSec)
        Catch ex As Exception
            Lg.Log("Error -- NumSeconds Unable to Convert Date date=" & [Date])
            Return NumSeconds(Now)   ' defaults to now
        End Try
    End Function

    Public Function NumSeconds(ByVal [Date] As Date) As Integer
        Try
            Dim NumSec As Long
            NumSec = DateDiff(DateInterval.Second, D_Start, [Date])
            Return CInt(NumSec)
        Catch ex As Exception
            Lg.Log("Error -- NumSeconds Unable to Convert Date date=" & [Date].ToString)
            Return NumSeconds(Now)   ' defaults to now
        End Try
    End Function

    Public Function GetDay(ByVal s As DateTime) As DateTime
        Return CDate(Format(s, StdDBDateFormat))
    End Function

#End Region

#Region "Q.931"

    ''' <summary>
    ''' "CR=nnnn TYPE" from a Q.931 message in hex: protocol discriminator, call reference length
    ''' and value, then the message type (ITU-T Q.931 table 4-2).
    ''' </summary>
    Public Function Q931Decode(ByVal hex As String) As String
        Try
            Dim crLen As Integer = CInt("&H" & hex.Substring(2, 2))
            Dim mt As String = hex.Substring(4 + crLen * 2, 2)
            Return "CR=" & hex.Substring(4, crLen * 2) & " " & Q931Name(mt, "01ALERTING 02CALL_PROCEEDING 03PROGRESS 05SETUP 07CONNECT 0DSETUP_ACK 0FCONNECT_ACK " &
                "20USER_INFO 21SUSPEND_REJ 22RESUME_REJ 25SUSPEND 26RESUME 2DSUSPEND_ACK 2ERESUME_ACK 45DISCONNECT 46RESTART 4DRELEASE " &
                "4ERESTART_ACK 5ARELEASE_COMPLETE 60SEGMENT 62FACILITY 6ENOTIFY 75STATUS_ENQUIRY 79CONGESTION_CONTROL 7BINFORMATION 7DSTATUS")
        Catch
            Return "Bad Q931 " & hex
        End Try
    End Function

    ''' <summary>
    ''' The names of the information elements after the message type, e.g. "Cause ConnectedNumber".
    ''' </summary>
    Public Function Q931SecondaryDecode(ByVal hex As String) As String
        Dim s As String = ""
        Try
            Dim i As Integer = 4 + CInt("&H" & hex.Substring(2, 2)) * 2 + 2
            Do While i + 2 <= hex.Length
                Dim ie As Integer = CInt("&H" & hex.Substring(i, 2))
                If ie >= &H80 Then
                    ' single-octet element
                    s &= Q931Name(hex.Substring(i, 1) & "0", "90Shift A0SendingComplete B0CongestionLevel D0Repeat") & " "
                    i += 2
                Else
                    s &= Q931Name(hex.Substring(i, 2), "04BearerCapability 08Cause 10CallIdentity 14CallState 18ChannelId 1CFacility 1EProgress " &
                        "20NetworkFacilities 27Notification 28Display 29DateTime 2CKeypad 34Signal 4CConnectedNumber 6CCallingNumber " &
                        "6DCallingSubaddress 70CalledNumber 71CalledSubaddress 74RedirectingNumber 78TransitNetwork 79RestartIndicator " &
                        "7CLowLayerCompat 7DHighLayerCompat 7EUserUser") & " "
                    i += 4 + CInt("&H" & hex.Substring(i + 2, 2)) * 2
                End If
            Loop
        Catch
        End Try
        Return s.Trim
    End Function

    Private Function Q931Name(ByVal code As String, ByVal table As String) As String
        For Each t As String In table.Split(" "c)
            If t.StartsWith(code) Then Return t.Substring(2)
        Next
        Return "0x" & code
    End Function

#End Region

End Module
