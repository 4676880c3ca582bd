Option Compare Text

Imports System.IO

''' <summary>
''' Appends timestamped lines to one text file and rotates that file by size.
''' </summary>
Public Class clsLogger
    Public FileName As String
    Private c_Directory As String


    Public Sub New(ByVal LogFileName As String)
        FileName = LogFileName
        c_Directory = System.IO.Path.GetDirectoryName(LogFileName)
        If Not File.Exists(LogFileName) Then
            Try
                File.WriteAllText(LogFileName, "Log file started" & ControlChars.CrLf)
            Catch ex As Exception
                log("Unable to create File Agent log file")
                log(ex.ToString)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Kill throws if the file is missing. The next log call recreates the file, since
    ''' AppendAllText creates it.
    ''' </summary>
    Sub EraseLog()
        Kill(FileName)
        log("The log was erased and recreated")
    End Sub
    Public Sub log(s As String)
        ' Writes from all threads go through the lock on Sites, so they also wait on any other
        ' code holding it. The same thread may re-enter.
        SyncLock Sites

            Try
                ' The timestamp has no year and four digits of fractions of a second. A failed
                ' write is dropped without notice.
                File.AppendAllText(FileName, Format(Now, "MM-dd HH:mm:ss-ffff") & " -- " & s & ControlChars.CrLf)
            Catch
                'No error handling here becasue sometimes when messages log too freqently
                '   an error is generated
            End Try
        End SyncLock

    End Sub


    ''' <summary>
    ''' Ar must not be Nothing. For example, s "x" and Ar {"a","b"} build "x cnt=2 -&gt; a,b,"
    ''' before RemoveLast.
    ''' </summary>
    Public Sub logAr(s As String, Ar() As String)
        s &= " cnt=" & Ar.Length & " -> "
        For Each s1 As String In Ar
            s &= s1 & ","
        Next
        log(RemoveLast(s))
    End Sub
    Public Sub LogLines(s As String)
        For Each s1 As String In Split(s, vbCrLf)
            lg.log(s1)
        Next
    End Sub
    ''' <summary>
    ''' Each distinct message is logged once for the life of the logger.
    ''' </summary>
    Public Sub LogOnce(ByVal s As String)
        Static Dim ht As New List(Of String)
        If ht.Contains(s) Then Exit Sub
        ht.Add(s)
        log(s)
    End Sub
    Public Sub LogDebug(ByVal s As String)
        log(s)
    End Sub
    Public Sub log(ByVal format As String, ByVal ParamArray values As Object())

        lg.log(String.Format(format, values))
    End Sub
    Public Sub log(ht As Hashtable)
        For Each de As DictionaryEntry In ht
            lg.log(de.Key.ToString & " = " & de.Value.ToString)
        Next
    End Sub
    ''' <summary>
    ''' The length check happens before a piece is added, so a line can run past CharsPerLine. With
    ''' "a,b,c", "," and 3, the lines are "a, b, " and "c, ".
    ''' </summary>
    Public Sub LogSplit(s As String, C As Char, CharsPerLine As Integer)

        Dim ln As String = ""
        For Each s1 As String In s.Split(C)
            If ln.Length > CharsPerLine Then
                log(ln)
                ln = ""
            End If
            ln &= s1 & ", "
        Next
        lg.log(ln)
    End Sub

    Public Sub Close()

    End Sub
    ''' <summary>
    ''' True if the directory exists or was created, False if creation failed.
    ''' </summary>
    Public Function CreateDirectory(Dir As String) As Boolean
        ' Creates the directory if it does not exist  Return success if successful
        CreateDirectory = True
        If IO.Directory.Exists(Dir) = False Then
            Try
                IO.Directory.CreateDirectory(Dir)
            Catch ex As Exception
                log("Error:  Unable to create backup directory: " & Dir)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' The parameter FileName hides the field, so this rotates the given file while messages still
    ''' go to the field's log. Above 4000000 bytes the file is copied to AppName_yyyyMMddHHmmss.log
    ''' and then deleted. If the copy fails, the file is kept and not deleted.
    ''' </summary>
    Public Sub ArchiveLog(FileName As String)


        Dim NewName As String = ""
        Dim s As String = ""
        Dim nLogSize As Integer = 4000000

        Dim Dir As String
        Dim Names() As String
        Try
            If Not File.Exists(FileName) Then
                log("Log File Started")
                Exit Sub
            End If
            If FileLen(FileName) <= nLogSize Then Exit Sub

            Dir = System.IO.Path.GetDirectoryName(FileName) & DirSep
            NewName = Dir & AppName & "_" & Format(Now, "yyyyMMddHHmmss") & ".log"
            Names = Directory.GetFiles(Dir, AppName & "_" & "*.log")

            'If there are more than ten files then delete the oldest ones
            If Names.Length > 10 Then
                Array.Sort(Names)
                Try
                    For i As Integer = 0 To Names.Length - 10
                        KillFile(Names(i))
                        Log("Age log file " & Names(i))
                    Next
                Catch
                End Try
            End If
            'Copy the current log file to the new log file
            Try
                System.IO.File.Copy(FileName, NewName)
            Catch
                Exit Sub
            End Try

            'log need to be deleted aftewrward
            Try
                Kill(FileName)
                log("Log File got too big and was re-created")

            Catch
                'Do nothing
            End Try
        Catch ex As Exception
            log("TestSizeofLog", ex, "Log File=" & FileName & " NewName=" & NewName)
        End Try

    End Sub

End Class
