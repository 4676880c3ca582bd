' Turns a process stack dump into one event. Process takes the pid from the last dot-separated
' part of the file name and reads the sibling "<name>.PSTACK" file. From the first line mentioning
' "signal handler", it joins a field from each of up to five following lines into a summary. The
' write time of the sibling ".PMAP" file dates the event, and the batch's ProcessDay check on that
' time decides whether the event is recorded at all.
Option Compare Text
Option Explicit On

Imports System.IO
Public Class clsPStacks

  Private c_Batch As clsBatchforLogs

  Sub New(ByVal Batch As clsBatchforLogs)

    c_Batch = Batch

  End Sub

  Public Shared Sub SetupMasterData()

  End Sub

  Function Process(ByVal File As clsFile_UC) As Integer

    Try

      If Not System.IO.File.Exists(File.FullFileName) Then
        Log("Error -- Unable to find file " & File.FullFileName)
        Return 0
      End If

      Dim PidName() As String = {}
      Dim Pid As Integer = 0

      Try
        PidName = File.FileName.Split(".")
        ' For example, "core.web.1234" gives Pid 1234 and PidName(1) "web". A non-numeric last
        ' part leaves Pid at 0, and processing goes on.
        Pid = CInt(PidName(PidName.Length - 1))
      Catch
        Log("Error -- Unable to determine pid for file=" & File.FullFileName)
      End Try

      Dim FBase As String = (Path.GetDirectoryName(File.FullFileName) & DirSep & File.FileName)

      Dim FPStackName As String = FBase & ".PSTACK"
      Dim FPSMapName As String = FBase & ".PMAP"
      Dim l As Integer
      Dim l2 As Integer

      If System.IO.File.Exists(FPStackName) Then

        Dim PStack As String = ""
        Dim Sa() As String = GetFileLines(FPStackName, True)
        Dim Sp() As String

        'potentially truncate
        For l = 0 To Sa.Length - 1 'TRUNCATE
          If Sa(l).Contains("signal handler") Then
            ' Holds the index of the signal-handler line. It is replaced by the full line count
            ' only when the event is recorded.
            File.TotalLines = l
            l += 1
            For l2 = l To l + 4
              If l2 >= Sa.Length Then GoTo TOO_FEW
              ' Splitting at most four ways keeps the rest of the line in Sp(3), so "#1 0x00ab in
              ' foo() from lib" yields "foo() from lib".
              Sp = Split(Sa(l2), " ", 4)
              If Sp.Length > 3 Then PStack += Sp(3) & " <|> "
            Next
            Exit For
          End If
        Next
TOO_FEW:

        ' With no PMAP file, the fixed 1980 date is what ProcessDay judges.
        Dim PMapModified As DateTime = New DateTime(1980, 1, 1)
        If System.IO.File.Exists(FPSMapName) Then
          PMapModified = System.IO.File.GetLastWriteTime(FPSMapName)
        End If

        If (c_Batch.ProcessDay(PMapModified)) Then

          ' The 5 matches the length of the trailing " <|> " separator added above.
          Dim St2 As String = TruncateStr(RemoveLast(PStack, 5), 240, "..")
          If St2 = "" Then St2 = "--- Empty --- "
          c_Batch.bt_Events.AddEvent(PMapModified, File.FileName.Split(".")(0), 1, "PStack", If(PidName.Length > 1, PidName(1), ""), St2 & " PID=" & Pid, File)
          File.UpdateDate(PMapModified)

        Else
          Return 0
        End If

        File.TotalLines = Sa.Length

      Else

        Log("Error -- PStack File " & FPStackName & " file does not exist but " & File.FullFileName & " exits")

      End If

      ' A missing PSTACK file is logged but still counts as processed.
      Return 1

    Catch ex As Exception
      Log("clsPStack.Process", ex, "")
      Return 0
    End Try

  End Function

End Class
