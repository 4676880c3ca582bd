Option Compare Text

Imports System.IO

Public Class clsFileBroker
    Private c_StitePath As String
    Private c_SiteName As String
    Private c_Moves As New List(Of Date)
    Private c_Months As New List(Of String)
    Private c_AllMoveDir As New List(Of String)
    Dim moveDateslist As List(Of Date)
    Private isUpgradeSystem As Boolean
    Private c_upgradeFileCnt As Integer
    Private c_SiteOptions As clsBatch.clsBatchOptions

    Public Sub New(ByVal siteOpt As clsBatch.clsBatchOptions, ByVal Sitename As String)
        c_SiteOptions = siteOpt
        isUpgradeSystem = CheckisUpgradedSystem()
        c_SiteName = Sitename
    End Sub

    Public Function moveAllTraceFiles(ByVal DevType As DevType) As List(Of String)
        Dim timer As clsProgramTimer = New clsProgramTimer("moveAllTraceFiles")
        moveDateslist = New List(Of Date)
        c_upgradeFileCnt = 0
        Select Case DevType
            Case DevType.H8K
                ' datadir get the trace file path
                c_AllMoveDir = MoveTraceFiles(c_SiteOptions.OptDir("DataDir") & DirSep, DevType)
            Case DevType.CDR
                c_AllMoveDir = MoveTraceFiles(c_SiteOptions.OptDir("CDRDirectory") & DirSep, DevType)
            Case DevType.OSB
                c_AllMoveDir = MoveTraceFiles(c_SiteOptions.OptDir("OBDirectory") & DirSep, DevType)
            Case DevType.OSS
                c_AllMoveDir = MoveTraceFiles(c_SiteOptions.OptDir("OBDirectory") & DirSep, DevType)
                c_AllMoveDir = MoveTraceFiles(c_SiteOptions.OptDir("OSSDirectory") & DirSep, DevType)
            Case DevType.PH
                c_AllMoveDir = MoveTraceFiles(c_SiteOptions.OptDir("AuxPhoneDirectory") & DirSep, DevType)
            Case DevType.RG
                c_AllMoveDir = MoveTraceFiles(c_SiteOptions.OptDir("AuxRGDirectory") & DirSep, DevType)
        End Select
        If isUpgradeSystem = True Then
            'If it is upgraded system then remove the flag after 7 days for that site 
            'As it will transfer all the files in the directory 
            Call DeleteUpgradeFlag()
        End If
        timer.Finished(10)
        Return c_AllMoveDir
    End Function


    Friend Function MoveTraceFiles(ByVal TraceDir As String, ByVal DevType As DevType) As List(Of String)
        Dim NewFiles() As String
        Dim OldFN As String = ""
        Dim lastDir As String = ""
        Dim sdir() As String = {"", ""}
        Dim D As Date

        Try
            If c_SiteOptions.GetMaskedOPT("Opt_BelvabexTest", 1) = True Then Return c_AllMoveDir
            Dim LocalDri As String = GetLocalDrive(TraceDir)

            If isUpgradeSystem = True Then
                'If it is upgraded system then move all files not processed before 15.
                NewFiles = getUnProcessFiles(LocalDri, DevType)
            Else
                NewFiles = GetFilesByExtension(LocalDri, GetFileExtention(DevType))
            End If
            If DevType = devType.OSS Then TraceDir = TraceDir.Replace("OpenBranch", "oss")

            For Each OldFN In NewFiles  ' data files
                D = GetTimefromFN(OldFN)
                If D = #1/1/1980# Then ' if not parseable remove it and goto next 
                    File.Delete(OldFN)
                    GoTo NextFile
                End If
                sdir = MakeNewDir(TraceDir, Format(D, "yyyy_MM_dd"))

                If lastDir <> sdir(0) Then
                    If Not Directory.Exists(sdir(0)) Then MkDir(sdir(0))
                End If
                Dim newFullFN As String = sdir(0) & DirSep & Path.GetFileName(OldFN)
                Try
                    If File.Exists(newFullFN) = False Then
                        File.Move(OldFN, newFullFN)
                        'Change release 8.0 last file name is used instead of  trace dir changes
                        If DevType <> DevType.SIPContext Then
                            If Not c_AllMoveDir.Contains(sdir(1)) Then
                                c_AllMoveDir.Add(sdir(1))
                                If Not moveDateslist.Contains(D) Then
                                    moveDateslist.Add(D)
                                End If
                            End If
                        End If
                    End If

                Catch cmd As IO.IOException
                    ' this wastes time but file either just exists and is 
                    ' already moved or the file is processing and new data
                    ' so this should just try again at a later time
                    If File.Exists(newFullFN) Then File.Delete(newFullFN)
                End Try
NextFile:
            Next
        Catch ex As Exception
            Log("clsFileBroker.MoveTraceFiles",
                ex, "Path=" & sdir(1) & " file=" & OldFN & "Message = " & ex.Message)

        End Try

        NewFiles = Nothing
        Return c_AllMoveDir

    End Function

    Public Function getUnProcessFiles(ByVal folder As String, ByVal dType As DevType) As String()
        Dim inProcessFiles As List(Of String) = New List(Of String)
        Try
            If Not Directory.Exists(folder) Then
                Log("Warning -- GetInProcessFiles() -- No Directory present at " & folder)
                Return inProcessFiles.ToArray()
            End If

            Dim files() As String = GetFilesByExtension(folder, GetFileExtention(dType))
            c_upgradeFileCnt += files.Length
            If files.Length = 0 Then
                Return inProcessFiles.ToArray()
            End If

            'Get all the file names from DB and then store in a List.
            Dim filesFromDB As DataTable
            Dim sqlStr As String
            Dim where As String = ""
            Dim Table As String = GetFilesDBName(dType, where)

            'Request for unprocess files seems to take ages for some sites. Untill the root issue is solved
            'cap the request for files processed last 15 days only.
            If (dType = modData.DevType.CDR) Then
                sqlStr = FormSQL("Select %cIdx, %cFile_Name from %t%", Table)
            ElseIf (dType = modData.DevType.H8K) Then
                sqlStr = FormSQL("Select %cIndex, %cFile from %t%", Table)
            Else
                sqlStr = FormSQL("Select %cIndex, %cFile from %t% ", Table) + " where " + where
            End If

            Dim dbToConnect As String = c_SiteOptions.Opt("DBName")
            Dim db As DataBase = GetDB(dbToConnect, c_SiteOptions, dType)
            Dim dbStatus As Boolean = db.OpenDB(c_SiteOptions, dType, False, Date.Today)
            If dbStatus = False Then
                Log("Error -- Unable to Open DB for Batch=" & dbToConnect & " opt=" & c_SiteOptions.AllOpts())
                Return inProcessFiles.ToArray()
            End If

            filesFromDB = db.DBtoDT(sqlStr, Table)
            db.Close()
            Dim filesFromDBList As List(Of String) = New List(Of String)

            Dim filename As String
            For Each row As DataRow In filesFromDB.Rows
                filename = Path.GetFileName(row.Item(1).ToString().ToLower())
                filesFromDBList.Add(filename)
            Next

            filesFromDBList.Sort()

            ' make a list of all files searching for each to see if it 
            ' was already processed

            Dim y As Integer = 0
            Dim filetocheck As String

            For x As Integer = 0 To files.Length - 1
                filetocheck = Path.GetFileName(files(x).ToLower())
                Dim index As Int32 = filesFromDBList.BinarySearch(filetocheck)
                If index < 0 Then
                    inProcessFiles.Add(files(x))
                    y += 1
                End If
            Next

            If inProcessFiles.Count > 0 Then
                Log("Debug -- getUnProcesseFile Found " & inProcessFiles.Count & " name=" & c_SiteOptions.Opt("DBName"))
            End If
            Return inProcessFiles.ToArray()
        Catch ex As Exception
            Log("clsFileBroker.getUnProcessFiles ", ex, "Name=" + c_SiteName)
            inProcessFiles.Clear()
            Return inProcessFiles.ToArray()
        End Try
    End Function

    Public Function GetDirToProcess(ByVal deviceType As DevType, ByVal d As Date) As String
        Return GetBatchFileDirforDevice(deviceType, d)
    End Function

    Public Function RemoveDir(deviceType As DevType, theFolder As String) As Boolean
        c_AllMoveDir.Remove(theFolder)
        Return True
    End Function

    Friend Function getMoveDates() As List(Of Date)
        Me.moveDateslist.Reverse()
        Return moveDateslist
    End Function

    Friend Function deleteMoveDate() As Boolean
        moveDateslist.Clear()
    End Function

    Friend Function deleteMoveDate(D As Date) As Boolean
        Try
            moveDateslist.Remove(D)
        Catch ex As Exception
        End Try
    End Function

    Friend Function getALLMoveFolders() As List(Of String)

        Return c_AllMoveDir
    End Function

    Private Function MakeNewDir(ByVal c_SitePath As String, ByVal d As String) As String()
        Dim dSTD As String
        Dim dIXLARIA As String

        Dim sSTD As String
        Dim sIXLARIA As String
        Dim newDirs(2) As String

        dSTD = c_SiteOptions.OptDir("DataDir")
        dIXLARIA = GetLocalDrive(c_SiteOptions.OptDir("DataDir"))

        sSTD = c_SitePath
        sIXLARIA = GetLocalDrive(c_SitePath)

        ' The data folder is matched in any letter case; the rest of the path keeps its own.
        newDirs(0) = Replace(sIXLARIA, dIXLARIA, dIXLARIA & "\" & d, 1, -1, CompareMethod.Text)
        newDirs(1) = Replace(sSTD, dSTD, dSTD & "\" & d, 1, -1, CompareMethod.Text)

        Return newDirs
    End Function

    Public Function AddArchiveFolder(ByVal device As DevType) As Integer
        Dim EarliestDay As Date

        Dim masterTraceFilesDir As String = c_SiteOptions.OptDir("DataDir")
        If masterTraceFilesDir.Equals("") Then
            Log("Error -- No Master Data Dir for site=" & c_SiteName & " stopping -- no data will be processeed")
            Return 0
        End If

        EarliestDay = GetDay(Now).Subtract(TimeSpan.FromDays(CDbl(c_SiteOptions.IntOpt("CleanDaysinRear"))))
        Dim subFolders() As String = Directory.GetDirectories(masterTraceFilesDir, "20*")
        Dim ArchiveDate As Date
        Dim tBp As String
        For Each subFolder As String In subFolders
            ' from the DataDir search all sub folders that match the naming patten
            ' for folders with data files to process
            Select Case device
                Case DevType.OSB
                    If Not Directory.Exists(subFolder & DirSep & "Openbranch") Then Continue For
                Case DevType.OSS
                    If Not Directory.Exists(subFolder & DirSep & "OpenBranch") Then Continue For
                    If Not Directory.Exists(subFolder & DirSep & "OSS") Then Continue For
                Case DevType.PH
                    If Not Directory.Exists(subFolder & DirSep & "phone") Then Continue For
                Case DevType.RG
                    If Not Directory.Exists(subFolder & DirSep & "rg") Then Continue For
                Case DevType.H8K
                    If Not Directory.Exists(subFolder) Then Continue For
                Case DevType.CDR
                    If Not Directory.Exists(subFolder & DirSep & "CDR") Then Continue For
            End Select
            ArchiveDate = GetDateFromPathName(subFolder)

            If Not moveDateslist.Contains(ArchiveDate) And GetDay(ArchiveDate) > EarliestDay Then moveDateslist.Add(ArchiveDate)
            ' archve from this directory

            tBp = GetBatchFileDirforDevice(device, ArchiveDate)
            If Not (c_AllMoveDir.Contains(tBp)) Then c_AllMoveDir.Add(tBp)

        Next
        Return 1
    End Function

    Public Function GetBatchFileDirforDevice(ByVal DevType As DevType, ByVal D As Date) As String
        Dim ixlariaDIR As String = ""
        Dim devPath As String = ""
        Dim ixlariaDIR2 As String
        Dim BaseTraceFilePath As String = c_SiteOptions.OptDir("DataDir")
        If DevType = devType.H8K Then
            devPath = ""
        End If

        If DevType = devType.RG Then
            devPath = "rg"
        End If

        If DevType = DevType.OSS Then
            devPath = "oss"
        End If

        If DevType = DevType.OSB Then
            devPath = "openbranch"

        End If
        If DevType = DevType.CDR Then
            devPath = "cdr"
        End If
        If DevType = DevType.PH Then
            devPath = "phone"
        End If

        If D <> #1/1/1980# Then
            If devPath.Equals("") Then
                ixlariaDIR = BaseTraceFilePath & DirSep & Format(D, "yyyy_MM_dd")
            Else
                ixlariaDIR = BaseTraceFilePath & DirSep & Format(D, "yyyy_MM_dd") & DirSep & devPath
            End If
        End If

        ixlariaDIR2 = GetLocalDrive(ixlariaDIR)
        If Not Directory.Exists(ixlariaDIR2) Then

            Try
                System.IO.Directory.CreateDirectory(ixlariaDIR2)
            Catch ex As Exception
                Log("Info -- No Directory present at dir=" & ixlariaDIR2 & " Continuing.")
            End Try
            Return ""
        Else
            Return ixlariaDIR & DirSep
        End If
    End Function

    Private Function CheckisUpgradedSystem() As Boolean
        Dim ixlariaDIR2 As String = GetLocalDrive(c_SiteOptions.OptDir("DataDir")) & DirSep & "upgrade"
        If File.Exists(ixlariaDIR2) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function DeleteUpgradeFlag() As Boolean
        Dim upgrade As String = ""
        Try
            upgrade = GetLocalDrive(c_SiteOptions.OptDir("DataDir")) & DirSep & "upgrade"
            If File.Exists(upgrade) Then
                If Now.Subtract(File.GetCreationTime(upgrade)).Days > CInt(c_SiteOptions.Opt("CleanDaysinRear")) Then
                    File.Delete(upgrade)
                    Log("Debug -- Removing the upgrade flag for " + c_SiteName)
                End If
            End If
        Catch ex As Exception
            lg.LogOnce("Error -- Unable to delete file " & upgrade)
        End Try

        Return False
    End Function

    Public Function getCountAllMoveFolders() As Integer
        Return c_AllMoveDir.Count
    End Function

    Public Sub TrimList()
        c_AllMoveDir.TrimExcess()
    End Sub

    Public Sub Deallocate()
        c_AllMoveDir = Nothing
    End Sub
End Class
