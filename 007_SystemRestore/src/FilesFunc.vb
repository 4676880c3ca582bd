' Restores configuration after a backup has been unpacked. GetTraceDirectory finds the trace-data
' share in the INI file under FENNOTIXConfigDir, and unzipdata launches a script with
' TracedataDir\Backup as its argument. CopyFiles then copies the files from that Backup\Config
' folder into BackupDir\Config. The single-file and directory helpers log their failures instead
' of throwing, while CopyFiles lets exceptions propagate.
Imports System
Imports System.IO
Imports System.Diagnostics
Module FilesFunc

''' <summary>
''' Sets TracedataDir from the "tracedatasharepath" key of FENNOTIX.ini. If the file or the key is
''' missing, TracedataDir keeps its earlier value, and when the key appears more than once the last
''' line wins.
''' </summary>
Sub GetTraceDirectory()
  If (File.Exists(FENNOTIXConfigDir & "\Config\FENNOTIX.ini")) Then
        Dim linepairs() As String
        For Each line In System.IO.File.ReadAllLines(FENNOTIXConfigDir & "\Config\FENNOTIX.ini")
            ' A line must split into exactly two parts, so a value that contains "=" is skipped:
            ' "a=b=c" gives three parts. The key comparison ignores case and surrounding spaces.
            linepairs = Split(line, "=")
            If (linepairs.Length = 2) Then

                If (linepairs(0).Trim.ToLower = "tracedatasharepath") Then
                    TracedataDir = linepairs(1).Trim
                End If
            End If
        Next
    End If
End Sub

Sub MoveFile(ByVal source As String, ByVal destination As String)
        Try
            ' Copies with overwrite and leaves the source in place, so a caller that wants a move
            ' deletes the source itself, as Main does.
            File.Copy(source, destination,True)
            ' This entry is appended to BackupDir\Restore.log after the copy, so when the source
            ' is that log, the entry does not appear in the copied file.
            Log("Move file from: " & source & " to " & destination)
        Catch ex As Exception
            Log("Error:  Unable to move file from: " & source & " to " & destination)
        End Try
    End Sub

    Sub DeleteFile(ByVal file As String)
        If IO.File.Exists(file) Then
            Try
                IO.File.Delete(file)
            Catch ex As Exception
                Log("Error:  Unable to delete file: " & file & " " & ex.ToString)
            End Try

        End If
    End Sub


  ''' <summary>
  ''' Every copy overwrites its target and has no handler. The first missing source file, or a
  ''' missing BackupDir\Config folder, throws out of this method and skips the remaining copies.
  ''' Only TLSConfig.xml is checked for existence first.
  ''' </summary>
  Sub CopyFiles()
        'Copy installed,restricted,context ant tracked files.
        File.Copy(TracedataDir & "\Backup\Config\install.xml", BackupDir & "\Config\install.xml",True)
        File.Copy(TracedataDir & "\Backup\Config\restricted.txt", BackupDir & "\Config\restricted.txt",True)
        File.Copy(TracedataDir & "\Backup\Config\ixlaria_context.conf", BackupDir & "\Config\ixlaria_context.conf" ,True)
        File.Copy(TracedataDir & "\Backup\Config\trustedIP.txt", BackupDir & "\Config\trustedIP.txt" ,True)
        File.Copy(TracedataDir & "\Backup\Config\branches.tmpl", BackupDir & "\Config\branches.tmpl",True)
        File.Copy(TracedataDir & "\Backup\Config\cats.txt", BackupDir & "\Config\cats.txt", True)
        File.Copy(TracedataDir & "\Backup\Config\jqsproc.txt", BackupDir & "\Config\jqsproc.txt", True)
        File.Copy(TracedataDir & "\Backup\Config\passconfig.ini", BackupDir & "\Config\passconfig.ini", True)
        File.Copy(TracedataDir & "\Backup\Config\Options.ini", BackupDir & "\Config\Options.ini", True)
        File.Copy(TracedataDir & "\Backup\Config\restricted.txt.bak", BackupDir & "\Config\restricted.txt.bak", True)
        File.Copy(TracedataDir & "\Backup\Config\trustedIP.txt", BackupDir & "\Config\trustedIP.txt", True)
        File.Copy(TracedataDir & "\Backup\Config\TimeZone.txt", BackupDir & "\Config\TimeZone.txt", True)
        If File.Exists(TracedataDir & "\Backup\Config\TLSConfig.xml") Then
            File.Copy(TracedataDir & "\Backup\Config\TLSConfig.xml", BackupDir & "\Config\TLSConfig.xml", True)
        End If
  End Sub


    Private Sub CopyDirectory(ByVal SourceDir As String, ByVal DestinationDir As String)
        Try
            ' This overload does not overwrite, so files that already exist in DestinationDir
            ' cause an exception, which is logged.
            My.Computer.FileSystem.CopyDirectory(SourceDir, DestinationDir)
        Catch ex As Exception
            Log("Unable to copy directory from " & SourceDir & "to " & DestinationDir & " Reason:" & ex.Message)
        End Try
    End Sub
    Sub DeleteDirectory(ByVal directory As String)
        Try
            IO.Directory.Delete(directory, True)
        Catch ex As Exception
            Log("Unable to delete folder" & directory)
        End Try
    End Sub

    Sub unzipdata()
        If File.Exists(UnZipPath + "\Zip\unzipdata.php") Then
            Try
                ' Process.Start returns without waiting for the launched program, so Main's
                ' one-second sleep is all that separates it from CopyFiles. The argument is quoted
                ' so that spaces in TracedataDir stay within one argument.
                System.Diagnostics.Process.Start(UnZipPath + "\Zip\unzipdata.php", """" & TracedataDir & "\Backup""")
            Catch ex As Exception
                Log("Unable to uncompress Backup.zip folder:" & ex.ToString)
                Log(ex.ToString)
            End Try
        End If
    End Sub

End Module
