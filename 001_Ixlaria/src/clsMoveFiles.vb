' Files the .gz and .cap captures lying directly in one folder into per-site day and hour
' subfolders, and deletes day folders older than a given age. AgeFiles parses back the
' Site_MMM_dd_yyyy names that CleanUpDirs builds. It turns the month part into a number through
' the month list made in the constructor, so both methods must keep that layout.
Option Compare Text

Imports System.IO
Public Class clsMoveFiles

    Dim c_StitePath, c_SiteName As String
    Dim c_Moves As New List(Of DateTime)
    Dim c_Months As New List(Of String)

    Sub New(StartDir As String, SiteName As String)

        c_StitePath = StartDir
        c_SiteName = SiteName
        For i = 0 To 11

            ' Culture-dependent abbreviations in month order, so IndexOf + 1 gives the month
            ' number.
            c_Months.Add(Format(#1/1/1980#.AddMonths(i), "MMM"))
        Next
    End Sub
    Friend Function CleanUpDirs(DB As modDataBase.DataBase) As List(Of String)
        Dim files(), SDir As String

        Dim Dirs As New List(Of String)

        files = Directory.GetFiles(c_StitePath)

        SDir = ""
        Dim f, NDir As String
        f = ""
        NDir = ""
        Dim Time As Date
        Dim Line As String

        Try
            For Each f In files
                If Path.GetExtension(f).ToLower = ".gz" OrElse Path.GetExtension(f).ToLower = ".cap" Then

                    Time = GetTimefromFN(f)
                    ' A file whose name yields this date is left where it is.
                    If Time = #1/1/1980# Then
                    Else
                        ' StartDir is joined straight to the site name, so the day folder is
                        ' inside StartDir only if StartDir ends with a separator; a file stamped
                        ' 14:05 goes to hour folder 14.
                        NDir = c_StitePath & c_SiteName & Format(Time, "_MMM_dd_yyyy") & DirSep & Format(Time, "HH")
                        If NDir <> SDir Then
                            If Not Directory.Exists(NDir) Then
                                MkDir(NDir)
                            End If

                            If Not Dirs.Contains(NDir) Then
                                Dirs.Add(NDir)
                            End If
                        End If
                        Line = NDir & DirSep & Path.GetFileName(f)
                        File.Move(f, Line)
                    End If
                End If
            Next
        Catch ex As Exception
            ' A failure ends the whole pass; files already moved stay moved, and the folders
            ' gathered so far are returned.
            Log("clsMoveFiles.CleanUpDirs", ex, "Path=" & NDir & " file=" & f)

        End Try
        Return Dirs
    End Function
    Function AgeFiles(AgeDays As Integer) As Integer
        Dim dirs(), Line, s, d, Parts() As String
        Dim Last, Items As Integer
        s = ""
        d = ""
        Items = 0
        Dim Day As DateTime
        dirs = Directory.GetDirectories(c_StitePath)
        Try
            For Each s In dirs
                Parts = s.Split("_"c)
                ' The whole path is split, so any other underscore in it changes the count and the
                ' folder is ignored.
                If Parts.Length = 4 And Parts(0).EndsWith(c_SiteName) Then
                    Day = DateSerial(Parts(3), c_Months.IndexOf(Parts(1)) + 1, Parts(2))
                    ' The test is strict: with AgeDays = 7, a folder dated exactly seven days
                    ' before GetDay(Now) is kept.
                    If Day < GetDay(Now).AddDays(-AgeDays) Then
                        For Last = 0 To 23
                            d = s & DirSep & Format(Last, "00")
                            Try
                                If Directory.Exists(d) Then _
                                    Directory.Delete(d, True)
                            Catch ex As Exception
                                Log("Warning -- Unable to delete directory " & d & " file=" & ex.Message)
                            End Try


                        Next
                        Items += 1
                        Line = s
                        ' Non-recursive, so it throws if anything besides the hour folders
                        ' remains; the outer handler then ends the loop, with this folder already
                        ' counted.
                        Directory.Delete(Line)

                    End If

                End If
            Next
        Catch ex As Exception
            Log("clsMoveFiles.AgeFiles", ex, "s=" & s & " u =" & d)
        End Try
        Return Items
    End Function


End Class
