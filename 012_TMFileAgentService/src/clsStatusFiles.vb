Imports System.IO

''' <summary>
''' Holds the status records for one batch's files, in the order they were added.
''' </summary>
Public Class clsStatusFiles

    Private c_Files As New List(Of clsStatusFile)
    Private c_Batch As clsBatchOptions
    Public c_Count As Integer = 0

    Public Sub New(ByVal Batch As clsBatchOptions)
        c_Batch = Batch
    End Sub

    Public Sub AddFiles(ByVal Files() As String)
        Dim fn As String

        ' Sorts the caller's array in place, so files are added in name order.
        Array.Sort(Files)
        For Each fn In Files
            AddFile(fn)
        Next
        c_Count = c_Files.Count()
    End Sub

    Public Sub AddFile(ByVal FileName As String)
        Dim SF As New clsStatusFile(FileName, c_Batch)
        c_Files.Add(SF)
        c_Count = c_Files.Count()
    End Sub
    Public Function GetFileNames() As String()
        Dim I As Integer
        Dim files() As String
        ReDim files(c_Files.Count - 1)

        For I = 0 To c_Files.Count - 1
            files(I) = c_Files(I).ExtFileName
        Next

        Return files
    End Function

    Public Function GetFiles() As List(Of clsStatusFile)
        Return c_Files
    End Function

#Region "DBUpdateStatus"
    Public Sub DBUpdateStatus()

        Try

        Catch ex As Exception
            Log("clsStatusFiles.DBUpdateStatus", ex, "")
        End Try

    End Sub
#End Region

    Public Class clsStatusFile

        Public FullFileName As String
        Public FileName As String       'No Dir or Ext
        Public FileExt As String
        Public FileNameWithExt As String        'no dir only file name
        Public ExtFileName As String    'This is the name with the extention, original
        Public IntFileName As String    'this is the internal file name
        Public FileDir As String        'This is the directory the file is in
        Public FileDate As Date = #1/1/1980#
        Public IntDeviceType As FileType = FileType.NA
        Public IntFileStatus As FileStatus = FileStatus.Processed     'this is the State of the File to Process
        Public TotalLines As Integer
        Public ProcessedLines As Integer   ' as total lines processed
        Public FileModificationTime As Date = #1/1/1980#
        Public FileSize As Integer = 0

        Public Sub New(ByVal FullName As String, ByVal Batch As clsBatchOptions)

            ' Only the bare name is lowercased, for the status tokens. The path stays as given,
            ' so the file is still found where names differ by case (Mono on Linux).
            FullFileName = FullName
            IntFileName = FullFileName
            FileName = Path.GetFileNameWithoutExtension(FullFileName).ToLower

            ' If FileInfo fails, the name, extension and folder fields remain Nothing and the size
            ' remains 0. A length above Integer range also throws here, after the other fields are
            ' set.
            Try
                Dim fi As New FileInfo(FullFileName)
                FileNameWithExt = fi.Name
                FileExt = fi.Extension
                FileDir = fi.DirectoryName
                FileModificationTime = fi.LastWriteTime
                FileSize = fi.Length
            Catch ex As Exception
                Log("Error getting file info for file=" & FullFileName)
            End Try

            ' The date comes from the file name. When the name gives 1/1/1980, the last write time
            ' is used instead.
            FileDate = GetTimefromFN(FileNameWithExt)
            If FileDate = #1/1/1980# Then FileDate = FileModificationTime

            DetermineFileType()

        End Sub

        Public Sub MoveFiletoTemp()
            Log("Warning -- File " & FullFileName & " moved to the temp directory.")
            Dim Dir As String = FileDir & DirSep & "temp"
            If Not IO.Directory.Exists(Dir) Then
                MkDir(Dir)
            End If

            Dim Fnew As String = Dir & DirSep & FileNameWithExt
            ' When a file with the same name is already in temp, the source is deleted instead of
            ' moved, and FullFileName keeps the old path.
            If File.Exists(Fnew) Then
                KillFileNoTest(FullFileName)
            Else
                File.Move(FullFileName, Fnew)
                FullFileName = Fnew
            End If

        End Sub

        Private Sub DetermineFileType()

            Try

            Catch ex As Exception
                Log("ClsStatusFiles.DetermineFileType: " & ex.Message)
            End Try

            ' Always ends as NA, whatever the file is.
            IntDeviceType = FileType.NA

        End Sub

    End Class

End Class
