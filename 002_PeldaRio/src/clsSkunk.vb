' Parses log lines into time, group, action, level and message, and turns the ERROR and WARN lines
' into events for the batch. Lines that cannot be parsed, or whose time cannot be resolved against
' the file's date, are counted as ignored.
Option Compare Text

Public Class clsSkunk

	Private c_Batch As clsBatchforLogs

	Public Sub New(ByVal Batch As clsBatchforLogs)
		c_Batch = Batch
	End Sub

	Public Function Process(ByVal File As clsFile_UC, StatusStr As String) As Integer
		Dim FileDate As Date = #1/1/1980#

		Try
			Dim lines As String() = File.GetLines() ' Get all lines in file
			If lines.Length = 0 Then
				Return 0
			End If
			Dim SDpy As clsStatusDisplay = New clsStatusDisplay(lines.Length)

			Dim Status As String = ""
			Dim FirstTime As Boolean = True
			Dim NextLineisStatus As String = ""
			Dim Time As String = ""
			Dim Seconds As String = ""
			Dim ActionStr As String = ""
			Dim LogGroupDate As String = ""
			Dim P3 As String = ""


			For Each lne As String In lines
				File.TotalLines += 1
				' The fields land in Time, Seconds (the bracketed group), ActionStr, LogGroupDate
				' (the level word) and P3 (the message text).
				If BreakDown(lne, Time, Seconds, ActionStr, LogGroupDate, P3) = False Then
					File.IgnoreedLines += 1
					Continue For
				End If

				If StatusStr <> "" And (File.TotalLines Mod 5000 = 0) Then
					SDpy.Intermediate(File.TotalLines, StatusStr)
					My.Application.DoEvents()
				End If

				' A result of 1/1/1980 means the time could not be resolved, so the line is
				' skipped.
				Dim LineDate As Date = GetSymphoniaLogDate(Time, File.FileDate) ' Get Date-Time of log.

				If LineDate = #1/1/1980# Then
					File.IgnoreedLines += 1
					Continue For
				End If
				FileDate = LineDate

				If FirstTime Then
					File.StartDate = FileDate
					FirstTime = False
				End If

				File.ProcessedLines += 1

				' INFO lines count as processed but produce no event. Option Compare Text makes
				' these level checks case-insensitive.
				If LogGroupDate = "INFO" Then
					Nop()
					Continue For
				End If
				If LogGroupDate = "ERROR" Or LogGroupDate = "WARN" Then
					c_Batch.bt_Events.AddEvent(FileDate, LogGroupDate, 1, ActionStr, "", P3, File)
				End If

			Next
			File.EndDate = FileDate
		Catch ex As Exception
			Log("clsSkunk.Process", ex, "")
		End Try

		Return File.TotalLines
	End Function

	''' <summary>
	''' Returns False when any expected delimiter is missing, or when the first token is not exactly
	''' 12 characters beginning with two digits. Any exception is logged and also returns False.
	''' </summary>
	Public Function BreakDown(ByVal s As String, ByRef p1 As String, ByRef p2 As String, ByRef p3 As String, ByRef p4 As String,
							  ByRef P5 As String) As Boolean
		Dim Index, Index2 As Integer
		Try

			' Get the "Date" field.
			Index = s.IndexOf(" "c)
			If Index < 0 Then Return False
			p1 = s.Substring(0, Index)
			If p1.Length <> 12 OrElse Not IsNumeric(p1.Substring(0, 2)) Then Return False
			'Get the "Group log" field.
			'[main]
			Index2 = s.IndexOf("]"c, Index + 1)
			If Index2 < 0 Then Return False
			' This skips the space and the opening bracket, so "[main]" yields "main".
			p2 = s.Substring(Index + 2, Index2 - Index - 2)
			' Jumps past "] {" to the start of the action text.
			Index = Index2 + 3

			'Get the "Action String"
			'{BTS: NONE} -> NONE
			Index2 = s.IndexOf("}"c, Index)
			If Index2 < 0 Then Return False
			p3 = s.Substring(Index, Index2 - Index)
			Index = Index2 + 2

			Index2 = s.IndexOf(" "c, Index)
			If Index2 < 0 Then Return False
			p4 = s.Substring(Index, Index2 - Index)
			' One extra space after the level word is skipped, so the message does not start with
			' a space.
			If s.Substring(Index2 + 1, 1) = " " Then
				Index2 += 1
			End If
			Index = Index2 + 1

			P5 = s.Substring(Index)

			Return True
		Catch ex As Exception
			Log("BreakDown", ex, "s=" + s)
		End Try
		Return False
	End Function

End Class
