' Turns a debug log into events. Lines that do not split into five colon-separated fields are
' treated as headers, and the header that follows a "----" line gives the start date. Each data
' line's time is that start date plus the seconds in its first field, counted from the first data
' line. Fields 2 to 4 go to the batch's event table.
Option Compare Text

Public Class clsSSDebug

	Private c_Batch As clsBatchforLogs

	Public Sub New(ByVal Batch As clsBatchforLogs)
		c_Batch = Batch
	End Sub

	Public Function Process(ByVal File As clsFile_UC) As Integer
		Dim EventTime As Date = #1/1/1980#
		Dim lines As String()

		Try
			lines = File.GetLines() ' Get all lines in file
			If lines.Length = 0 Then
				Return 0
			End If
			Dim Status As String = ""
			Dim SDpy As clsStatusDisplay = New clsStatusDisplay(lines.Length)

			Dim FirstStatus As String = ""
			Dim FirstTime As Boolean = True

			Dim FirstDateTime As Date
			Dim Vals As String()
			Dim seconds As String = ""
			Dim FirstSec As Integer = 0
			Dim Sec As Integer
			Dim NextLineisStatus As String = ""

			For Each Str As String In lines
				File.TotalLines += 1
				If Status <> "" And (File.TotalLines Mod 5000 = 0) Then
					SDpy.Intermediate(File.TotalLines, Status)
				End If
				' The split is capped at five fields, so any colons after the fourth stay inside
				' the last field.
				Vals = Split(Str, ":", 5)

				If File.TotalLines = 16 Then
					Nop()
				End If
				'Date
				'Categories:
				'0:07:12:      0.000:* NO-SK1-S:VC_DATA_L (EV_RELEASE-EV_NONE)  eVRC8     NONE        TRAFFIC      1
				'0   7   12.000 * NO-SK1-S:VC_DATA_L (EV_RELEASE-EV_NONE)  eVRC8     NONE        TRAFFIC      1
				' 191   7   12.753 * 262-18-29647: VC_DATA_L (EV_RELEASE-EV_NONE)  eVRC8      V      1o TRAFFIC call


				If Vals.Length <> 5 Then
					If NextLineisStatus.StartsWith("----") Then
						' Log header, Month-Day-Year
						Dim timevals As String() = Str.Replace("  ", " ").Split(" "c)
						' The fields are rearranged into a month-day-year time string and
						' converted to a Date by implicit conversion.
						FirstDateTime = timevals(1) + " " + timevals(2) + " " + timevals(4) + " " + timevals(3)
						File.StartDate = FirstDateTime
						Log("Info -- Found Starting Date of " & FirstDateTime)
					End If
					NextLineisStatus = Str
					File.IgnoreedLines += 1
					Continue For
				End If
				' We have line of data (Vals.Length = 5)

				If FirstTime Then
					FirstSec = CInt(Vals(0))
					FirstTime = False
				End If

				' The offset is counted from the first data line. For example, first lines at 0
				' and later at 191 give an event time 191 seconds after the start date. A negative
				' difference is taken as a wrap and gets 100,000 added.
				Sec = CInt(Vals(0)) - FirstSec
				If Sec < 0 Then Sec += 100000
				EventTime = FirstDateTime.AddSeconds(Sec)
				File.ProcessedLines += 1

				Vals(3) = Vals(3).Replace("*", "").Trim

				c_Batch.bt_Events.AddEvent(EventTime, "SSDebug", 1, Vals(2), Vals(3), Vals(4), File)
			Next
			File.EndDate = EventTime
		Catch ex As Exception
			Log("clsSkunk.Process", ex, "")
		End Try

		' Returns the file's running line count, which includes lines counted before any exception
		' stopped the loop.
		Return File.TotalLines
	End Function
End Class
