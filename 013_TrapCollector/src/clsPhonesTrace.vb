' Keeps one trace object per phone IP address. Each received trace is written raw to that phone's
' text file, and SIP message lines are also turned into records in its CAP file through
' PhoneTracetoCAP. SaveTrace routes data by sender address and creates the phone on first contact,
' while CntTrap only counts. Tick is called repeatedly with a running count so each phone flushes
' its files, updates its row in the shared Status table and periodically switches to new files.
' Option Compare Text makes the = string comparisons here, including the IP lookup,
' case-insensitive.
Option Compare Text

Imports System.IO
Public Class clsPhonesTrace
    Dim c_Phones As New List(Of clsPhoneTrace)
    Public Function Add(ByVal IP As String) As clsPhoneTrace
        Dim p As clsPhoneTrace = GetPH(IP)


        If p Is Nothing Then
            p = New clsPhoneTrace(IP)
            c_Phones.Add(p)
        End If
        Return p
    End Function
    Public Sub Close()
        For Each p In c_Phones

            p.Close()
        Next
    End Sub

    Public Sub SaveTrace(ByVal Ar() As Byte, ByVal EP As System.Net.IPEndPoint)
        Dim p As clsPhoneTrace = GetPH(EP)
        If p IsNot Nothing Then
            p.SaveTrace(Ar)
        Else
            ' A first trace from an unknown sender creates the phone keyed by address only, so
            ' different ports of one IP share a phone.
            p = Add(EP.Address.ToString())
            If p Is Nothing Then
                Log("Unable to add new phone for ip=" & EP.ToString)
            End If
            p.SaveTrace(Ar)
        End If

    End Sub

    Public Sub Tick(ByVal cnt As Long)

        For Each P In c_Phones
            P.Tick(cnt)

        Next
    End Sub
    Public Sub CntTrap(ByVal EP As System.Net.IPEndPoint)
        ' The global Traps total counts every trap, even from an address with no phone yet; only
        ' known phones get a per-phone count.
        Traps += 1

        Dim p As clsPhoneTrace = GetPH(EP)
        If p IsNot Nothing Then
            p.cntTrap()
        End If

    End Sub
    Public Sub PhoneTraceFiletoCAP(ByVal FileName As String)

        Log("Make cap file from Phone Trace for file -> " & FileName)
        Dim cap As clsCAPLogger = New clsCAPLogger(PhoneDataDir & "/Phone.cap", True)

        Dim i As Integer
        Try
            i = MakePhoneCap(FileName, cap)
        Finally
            cap.Close()
        End Try
        Log("Generated " & i & " cap records and put result in file -> " & PhoneDataDir & "/Phone.cap")
    End Sub


    Public Function GetPH(ByVal IP As String) As clsPhoneTrace

        For Each p In c_Phones
            If IP = p.IPAddress Then
                Return p
            End If
        Next
        Return Nothing
    End Function

    Public Function GetPH(ByVal EndPoint As System.Net.IPEndPoint) As clsPhoneTrace
        Return GetPH(EndPoint.Address.ToString)
    End Function
    Public Sub FlushPH()

        ' Enumerates a ToList copy because removePH changes c_Phones, and changing a List while
        ' enumerating it directly throws.
        For Each p In c_Phones.ToList()
            p.Close()
            removePH(p.IPAddress)
        Next

    End Sub

    Public Sub removePH(ByVal IP As String)
        Dim p As clsPhoneTrace = GetPH(IP)
        ' For an unknown IP, p is Nothing and Remove leaves the list unchanged.
        c_Phones.Remove(p)
    End Sub


    Private Function MakePhoneCap(ByVal TraceFN As String, ByVal CAP As clsCAPLogger) As Integer
        Dim ret As Integer = 0

        Dim row As String = ""
        Dim LastRow As String = ""


        ' A header line starts a new record and other lines join the current one with two spaces,
        ' so a multi-line trace becomes one string; each record is handled only when the next
        ' header moves it into LastRow.
        For Each s In File.ReadAllLines(TraceFN)
            If s.Contains("___TRACE:__") Then
                LastRow = row
                row = s

            Else
                row &= s & "  "
                Continue For
            End If

            ' Same 30-space padding as Message, so both paths give PhoneTracetoCAP strings with
            ' the same offsets.
            If LastRow.StartsWith("___TRACE:__") Then
                LastRow = Space(30) & LastRow
            End If
            If LastRow.Contains("SIP Messages") Then
                Dim i As Integer = LastRow.IndexOf("In<----")
                If i > 0 Then
                    ' i + 7 skips the seven-character marker, so a marker at index 45 passes 52,
                    ' the start of the text after it.
                    PhoneTracetoCAP(LastRow, i + 7, False, CAP, "")
                    ret += 1
                End If

                i = LastRow.IndexOf("Out--->")
                If i > 0 Then
                    PhoneTracetoCAP(LastRow, i + 7, True, CAP, "")
                    ret += 1
                End If

            End If
        Next

        Return ret

    End Function
    Public Class clsPhoneTrace
        Public IPAddress As String = ""
        Public TraceFile As String = ""
        Dim c_CAP As clsCAPLogger
        Dim StatusRow As DataRow

        Dim c_DN As String = ""
        Dim c_Stream As StreamWriter
        Dim c_Flow As String = ""
        Dim c_Date As DateTime = Now
        Dim c_TrapCNT As Long = 0
        Dim c_MessageCNT As Long = 0
        Dim c_CAPCNT As Long = 0
        Public lastWriteTime As DateTime = Now
        Sub New(ByVal IP As String)
            IPAddress = IP
            TraceFile = GetNextFileName(".txt")
            c_Stream = New StreamWriter(TraceFile)
            c_CAP = New clsCAPLogger(GetNextFileName(".cap"), True)
            Log("Create new phone traces for IP=" & IP)
            ' Values follow the Status table's column order; the returned row is kept so Tick can
            ' update it in place.
            StatusRow = Status.Rows.Add(IP, "Unkown", 0, 0, 0, Now, "Invite")
        End Sub
        Public Function CapFile() As String
            Return c_CAP.ActualFileName
        End Function
        Public Sub SaveTrace(ByVal ar() As Byte)
            Dim s As String = BytetoStr(ar)

            WriteLine(s)
            s = Replace(s, vbLf, vbLf & " ")
            Message(s)

            c_MessageCNT += 1
            Messages += 1
            c_Date = Now

        End Sub
        Public Sub cntTrap()
            c_TrapCNT += 1
        End Sub
        Public Sub Message(ByVal u As String)

            Dim s As String = ""
            If u.StartsWith("___TRACE:__") Then
                u = Space(30) & u
            End If

            If u.Contains("SIP Messages") Then    '' only want messages

                Dim i As Integer
                ' Each marker is tested separately, so one message can yield several CAP records,
                ' with s holding the last result; "In<----" and "In <---" are both seven
                ' characters, so i + 7 fits either.
                i = u.IndexOf("In<----")
                If i > 0 Then
                    s = PhoneTracetoCAP(u, i + 7, False, c_CAP, c_DN)
                    c_CAPCNT += 1
                End If

                i = u.IndexOf("In <---")
                If i > 0 Then
                    s = PhoneTracetoCAP(u, i + 7, False, c_CAP, c_DN)
                    c_CAPCNT += 1
                End If

                i = u.IndexOf("Out--->")
                If i > 0 Then
                    s = PhoneTracetoCAP(u, i + 7, True, c_CAP, c_DN)
                    c_CAPCNT += 1
                End If
            End If

            While c_Flow.Length > 90
                c_Flow = GetSubstr(c_Flow, ",")
            End While
            ' Under Option Compare Text this matches "invite" in any letter case, so an INVITE
            ' clears the flow and starts it over.
            If "INVITE" = s.ToLower Then c_Flow = ""
            If s <> "" Then
                c_Flow &= s & ","
            End If

        End Sub

        Public Sub Tick(ByVal cnt As Long)
            c_CAP.Flush()

            c_Stream.Flush()
            StatusRow("Traces") = c_MessageCNT
            StatusRow("Flow") = TruncateStr(RemoveLast(c_Flow), 100, "..")
            StatusRow("DN") = c_DN

            StatusRow("Last") = c_Date

            StatusRow("Traps") = c_TrapCNT
            StatusRow("CAPs") = c_CAPCNT

            CheckFiles(cnt)

        End Sub

        Public Sub Close()

            c_CAP.Close()

            c_Stream.Close()

        End Sub
        Public Sub WriteLine(ByVal s As String)
            Try
                c_Stream.WriteLine(s)
                c_Stream.Flush()
                lastWriteTime = Now

            Catch ex As Exception
                Log(ex.Message)
                Try
                    c_Stream.Close()
                Catch
                End Try
                TraceFile = GetNextFileName(".txt")
                c_Stream = New StreamWriter(TraceFile, True)
                Log("Create new tracefile opened" & TraceFile)
                c_Stream.WriteLine(s)
            End Try
        End Sub


        Sub CheckFiles(ByVal Cnt As Long)

            ' For example, a cnt of 3600 switches files and 3601 returns; a cnt of 0 also
            ' switches, since 0 Mod 1800 = 0.
            If Cnt Mod 1800 <> 0 Then Return   '' every 30 minutes

            Dim BlockCNT As Boolean = True
            Try
                Close()

            Catch ex As Exception

            End Try

            ' An empty trace file is deleted together with its CAP file, so idle phones don't
            ' leave empty pairs each interval.
            If FileSize(TraceFile) < 1 Then

                File.Delete(TraceFile)
                c_CAP.RemoveFile()

            End If
            TraceFile = GetNextFileName(".txt")
            c_Stream = New StreamWriter(TraceFile, True)

            c_CAP = New clsCAPLogger(GetNextFileName(".cap"), True)

        End Sub

        Public Function GetNextFileName(ByVal Ext As String) As String
            Dim IP As String = IPAddress

            PhoneDataDir = GetLocalDrive(Options.Opt("AuxPhoneDirectory"))

            If IP.Contains(":") Then
                ' Colons from IPv6 addresses are not allowed in Windows file names, so "fe80::1"
                ' becomes "PH_fe80--1_<yyyyMMddHHmmss>.txt".
                IP = IP.Replace(":", "-")
            End If

            Return PhoneDataDir & "\PH_" & IP & "_" & Format(Now, "yyyyMMddHHmmss") & Ext
        End Function


    End Class


End Class
