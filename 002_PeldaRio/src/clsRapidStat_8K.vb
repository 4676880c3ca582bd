' Scans a status report line by line, turning known key/value lines and error lines into events. A
' line right after a dashed separator sets the date used for later events. A "Report run on node:"
' line sets the node id attached to them, so both apply only to events from lines further down.
' Each line is first offered to CheckMiscInfo, and only lines it rejects are searched for
' "failed", "ERROR:" and "WARNING:".
Option Compare Text
Option Explicit On
Imports System.Windows.Forms

Imports System.Collections.Generic

Public Class clsRapidStat_8K

  Dim c_NodeID As String = ""
  Dim c_RapidStatDate As DateTime
  Dim c_MiscStrings As New List(Of String)
  Dim c_Batch As clsBatchforLogs

  Sub New(ByVal Batch As clsBatchforLogs)

    c_Batch = Batch

    ' Keys are stored lower-case so that CheckMiscInfo, which lower-cases the key it finds,
    ' matches them regardless of case.
    Dim s() As String = {"Node 1 id", _
                         "Node 2 id", _
                         "Active Patchset Level", _
                         "Solution", _
                         "Hardware Platform", _
                         "Subscribers Balancing"}
    Dim St As String

    For Each St In s
      c_MiscStrings.Add(St.ToLower)
    Next

  End Sub

  Public Shared Sub SetupMasterData()


  End Sub

  Function Process(ByVal File As clsFile_UC) As Integer

    If Not System.IO.File.Exists(File.FullFileName) Then
      Log("Error -- Unable to find file " & File.FullFileName)
      Exit Function
    End If

    File.UpdateDate(System.IO.File.GetLastWriteTime(File.FullFileName))

    Dim Sa() As String = GetFileLines(File.FullFileName, True)
    Dim S As String
    Dim S_last As String = ""

    Dim Found As Boolean
    Dim s_critical() As String = {"failed", "ERROR:", "WARNING:"}
    Dim s_ic As String

    For Each S In Sa

      If S_last = "-----------------------------" Then

        Dim Ss() As String = RemoveSpaces(S).Split(" ")

        If Ss.Length = 6 Then
          ' A six-field line is rebuilt from its 2nd, 3rd, 6th and 4th fields, in that order.
          ' CType throws if that text does not convert to a date.
          c_RapidStatDate = CType(Ss(1) & " " & Ss(2) & " " & Ss(5) & " " & Ss(3), DateTime)
        Else
          Log("Error -- unable to convert " & S & " to a date")
        End If

      End If

      File.TotalLines += 1

      If CheckMiscInfo(S, File) Then
        File.ProcessedLines += 1
      Else
        Found = False
        For Each s_ic In s_critical
          ' A line holding several markers raises one event and adds one processed count per
          ' marker.
          If S.Contains(s_ic) Then
            c_Batch.bt_Events.AddEvent(c_RapidStatDate, s_ic, 1, File.FileType.ToString, c_NodeID, CleanPrintable(S), File)
            File.ProcessedLines += 1
            Found = True
          End If
        Next
        If Not Found Then
          File.IgnoreedLines += 1
        End If
        ' Only lines not taken as misc info become the previous line, so the date line must follow
        ' the separator directly.
        S_last = S
      End If

    Next

  End Function

  Function CheckMiscInfo(ByVal s As String, ByVal File As clsFile_UC) As Boolean

    ' Lines under 20 characters are never treated as key/value pairs.
    If s.Length < 20 Then Return False

    ' Gives lines such as "Node 1 id   x" a colon after the key so the split below finds it. The
    ' replace is case-sensitive.
    s = s.Replace("id", "id:")

    If s.Contains("Subscribers Balancing") Then
      s = s.Replace("(registered endpoints)....." & vbBack, ":")
    End If

    If s.Contains("Report run on node:") Then
      ' Keeps only the text between the first and second colon.
      c_NodeID = "Node=" & s.Split(":")(1).Trim
    End If

    Dim ss() As String

    ' Splits at the first colon only, so values may contain colons. The event name uses the
    ' untrimmed key.
    ss = Split(s, ":", 2)
    If ss.Length = 2 Then
      Dim sKey As String = ss(0).Trim

      If c_MiscStrings.Contains(sKey.ToLower) Then
        c_Batch.bt_Events.AddEvent(c_RapidStatDate, ss(0), 1, FileType.RapidStat.ToString, c_NodeID, CleanPrintable(ss(1)).Trim, File)
        Return True
      End If

    End If

    Return False

  End Function

End Class
