Imports Svc = TMFileAgentService

Public Class FileAgentTests

    <Fact>
    Public Sub Service_StartsAndStops_UnderMonoService()
        Using a As New Agent()
            Dim bin As String = a.Box.Folder("bin")
            Dim built As String = AppDomain.CurrentDomain.BaseDirectory
            For Each f As String In Directory.GetFiles(built)
                File.Copy(f, Path.Combine(bin, Path.GetFileName(f)))
            Next
            Dim lockFile As String = Path.Combine(a.Box.Root, "agent.lock")
            Dim logFile As String = Path.Combine(bin, "TMFileAgentService.log")
            Dim readLog As Func(Of String) = Function() If(File.Exists(logFile), File.ReadAllText(logFile), "")

            Using p As Process = Process.Start(New ProcessStartInfo("mono-service", "-l:" & lockFile & " -d:" & bin & " --no-daemon TMFileAgentService.exe") With {.UseShellExecute = False})
                Assert.True(App.WaitUntil(Function() readLog().Contains("Started Ixlaria File Agent service"), 60000), readLog())
                Process.Start("kill", "-TERM " & File.ReadAllText(lockFile).Trim()).WaitForExit()
                Assert.True(p.WaitForExit(30000))
            End Using

            Dim log As String = readLog()
            Assert.Contains("Startup for site: site1", log)
            Assert.Contains("Close Down Site=site1", log)
            Assert.Contains("Stopped Ixlaria File Agent service", log)
        End Using
    End Sub

    <Fact>
    Public Sub FirstRun_RecordsFilesOnDiskMissingFromTheTable()
        Using a As New Agent()
            Dim recent As String = a.Box.WriteFile(Path.Combine("data", Agent.DayFolder(0), "Phone", "ph_dev3_" & Agent.Stamp(0) & ".cap"), "12345")
            ' Day folders as old as CleanDaysinRear are left to the clean-up.
            a.Box.WriteFile(Path.Combine("data", Agent.DayFolder(10), "Phone", "ph_dev4_" & Agent.Stamp(10) & ".cap"), "x")

            a.Start()
            a.WaitRuns(1)

            Dim rows = a.Rows("PH")
            Assert.Equal(1, rows.Count)
            Assert.Equal(recent.ToLower(), rows(0)("File"))
            Assert.Equal("dev3", rows(0)("Device"))
            Assert.Equal(5L, Convert.ToInt64(rows(0)("Size")))
            Assert.Equal(Today.AddHours(10), CDate(rows(0)("File_Date")))
        End Using
    End Sub

    <Fact>
    Public Sub IncomingFiles_MoveIntoTheDatedStore_AndAreRecorded()
        Using a As New Agent()
            Dim name As String = "ph_dev1_" & Agent.Stamp(1) & ".cap"
            a.Incoming(name)

            a.Start()
            a.WaitRuns(2)

            Dim moved As String = Path.Combine(a.Data, Agent.DayFolder(1), "Phone", name)
            Assert.True(File.Exists(moved))
            Assert.Empty(Directory.GetFiles(a.Inbox))
            Dim row = Assert.Single(a.Rows("PH"))
            Assert.Equal(moved.ToLower(), row("File"))
            Assert.Equal(Today.AddDays(-1).AddHours(10), CDate(row("File_Date")))
            Assert.Equal("dev1", row("Device"))
            Assert.Equal("Pending", row("Status"))
            Assert.Equal(CLng(name.GetHashCode()), Convert.ToInt64(row("HSCode")))
            Assert.Equal(CLng(("data of " & name).Length), Convert.ToInt64(row("Size")))
        End Using
    End Sub

    <Fact>
    Public Sub MySqlSite_RecordsTheFilesOfEveryDevice()
        Using a As New Agent()
            Dim name As String = "fileagent_" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim rgInbox As String = a.Box.Folder("in", "rg")
            a.Box.WriteFile("site/config.ini", String.Join(vbCrLf, "DBName=" & name, "DBType=MYSQL", "IP=127.0.0.1", "UserName=root", "Password=",
                                                         "DataDir=" & a.Data, "AuxRGDirectory=" & rgInbox, "AuxPhoneDirectory=" & a.Inbox, "DBPartition=1", "CleanDaysinRear=10"))
            For i As Integer = 1 To 2
                a.Incoming("ph_dev" & i & "_" & Agent.Stamp(0) & ".cap")
                a.Box.WriteFile(Path.Combine("in", "rg", "rg_" & Agent.Stamp(0) & "_00000000000" & i & ".cap"), "rg")
            Next

            a.Start()
            a.WaitRuns(2)

            Using c As New MySql.Data.MySqlClient.MySqlConnection("server=127.0.0.1;user=root;password=;database=" & name)
                c.Open()
                Try
                    Assert.Equal(4L, CLng(New MySql.Data.MySqlClient.MySqlCommand("select count(*) from Files", c).ExecuteScalar()))
                Finally
                    Call New MySql.Data.MySqlClient.MySqlCommand("drop database " & name, c).ExecuteNonQuery()
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub StatusFile_WithCodes_SetsTheStatusOfThoseFiles()
        Using a As New Agent()
            a.Incoming("ph_dev1_" & Agent.Stamp(0) & ".cap")
            a.Incoming("ph_dev2_" & Agent.Stamp(0) & ".cap")
            a.Start()
            a.WaitRuns(2)
            Dim code As Object = a.Rows("PH", "Device = 'dev1'")(0)("HSCode")

            Dim fa As String = Path.Combine(a.Queue, "FileAgent_site1_PH_Processed_1.fa")
            File.WriteAllLines(fa, {code.ToString(), "not a code"})
            a.WaitRuns(2)

            Assert.False(File.Exists(fa))
            Dim dev1 = a.Rows("PH", "Device = 'dev1'")(0)
            Assert.Equal("Processed", dev1("Status"))
            Assert.IsType(Of DateTime)(dev1("ProcessedDate"))
            Assert.Equal("Pending", a.Rows("PH", "Device = 'dev2'")(0)("Status"))
        End Using
    End Sub

    <Fact>
    Public Sub StatusFiles_ByDate_AndWithoutCodes()
        Using a As New Agent()
            a.Incoming("ph_dev1_" & Agent.Stamp(0) & ".cap")
            a.Incoming("ph_dev2_" & Agent.Stamp(1) & ".cap")
            a.Incoming("ph_dev3_" & Agent.Stamp(0) & ".log")
            a.Start()
            a.WaitRuns(2)

            ' The name 002's writeQueueFile gives, with another status: today's entries but the
            ' status-log (NA) ones.
            Dim byDate As String = Path.Combine(a.Queue, "FileAgent_site1_PH_Missing_daily-entries_" & Format(Today, "yyyy-MM-dd") & ".fa")
            File.WriteAllText(byDate, "")
            Dim noCodes As String = Path.Combine(a.Queue, "FileAgent_site1_PH_OnHold_2.fa")
            File.WriteAllLines(noCodes, {"abc", ""})
            a.WaitRuns(2)

            Assert.False(File.Exists(byDate))
            Assert.False(File.Exists(noCodes))
            Assert.Equal("Missing", a.Rows("PH", "Device = 'dev1'")(0)("Status"))
            Assert.Equal("Pending", a.Rows("PH", "Device = 'dev2'")(0)("Status"))
            Assert.Equal("NA", a.Rows("PH", "Device = 'dev3'")(0)("Status"))
        End Using
    End Sub

    <Fact>
    Public Sub ImportList_OfTheOnDemandSite_RecordsTheListedFiles()
        Using a As New Agent("ONDEMANDANALYSIS")
            Dim listed As String = a.Box.WriteFile(Path.Combine("upload", "ph_dev9_" & Agent.Stamp(0) & ".cap"), "x")
            Dim list As String = Path.Combine(a.Queue, "FileAgent_upload_PH_import_1.fa")
            File.WriteAllLines(list, {listed, Path.Combine(a.Box.Root, "gone.cap")})

            a.Start()
            a.WaitRuns(2)

            Assert.False(File.Exists(list))
            Dim row = Assert.Single(a.Rows("PH"))
            Assert.Equal(listed.ToLower(), row("File"))
            Assert.Equal("dev9", row("Device"))
        End Using
    End Sub

    <Fact>
    Public Sub DailyCleanup_DeletesRowsOlderThanCleanDaysinRear()
        Using a As New Agent()
            a.Incoming("ph_dev1_" & Agent.Stamp(10) & ".cap")
            a.Incoming("ph_dev2_" & Agent.Stamp(11) & ".cap")
            a.Start()
            a.WaitRuns(2)
            Assert.Equal(2, a.Rows("PH").Count)

            ' What the hour-1 check sets once a day.
            Svc.modData.Sites.GetSite("site1").ForceCleanUP = True
            a.WaitRuns(2)

            Assert.Contains("Do Cleanup Actions - Delete Old Data", a.Log)
            Assert.Equal("dev1", Assert.Single(a.Rows("PH"))("Device"))
        End Using
    End Sub

    <Fact>
    Public Sub FileName_ChoosesFolderDateAndWhetherItIsRecorded()
        Using a As New Agent()
            Dim move = Function(name As String)
                           Dim f As New Svc.clsFiles.clsFile(a.Incoming(name), Nothing)
                           f.MoveFile(a.Data, a.Inbox, Svc.DevType.PH, "site1")
                           Return f
                       End Function
            Dim day2 As String = Path.Combine(a.Data, Agent.DayFolder(2))

            Dim cap = move("ph_dev1_" & Agent.Stamp(2) & ".cap")
            Assert.True(File.Exists(Path.Combine(day2, "Phone", "ph_dev1_" & Agent.Stamp(2) & ".cap")))
            Assert.Equal(Svc.FileType.PH, cap.IntFileType)

            Dim statusLog = move("ph_dev1_" & Agent.Stamp(2) & ".log")
            Assert.True(File.Exists(Path.Combine(day2, "Phone", "Logs", "ph_dev1_" & Agent.Stamp(2) & ".log")))
            Assert.Equal(Svc.FileStatus.NA, statusLog.IntFileStatus)

            ' Another device's capture goes to that device's folder and is not recorded here.
            Dim other = move("oss_sbc1_c1_" & Agent.Stamp(2) & ".cap")
            Assert.True(File.Exists(Path.Combine(a.Data, "OSS", "oss_sbc1_c1_" & Agent.Stamp(2) & ".cap")))
            Assert.Equal(Svc.FileType.NA, other.IntFileType)

            Dim unknown = move("notes.dat")
            Assert.True(File.Exists(Path.Combine(a.Data, Agent.DayFolder(0), "PH", "Unknown", "notes.dat")))
            Assert.Equal(Svc.FileType.Unknown, unknown.IntFileType)

            move("done.flag")
            Dim dup = move("ph_dev1_" & Agent.Stamp(2) & ".cap")
            Assert.Equal(Svc.FileType.NA, dup.IntFileType)
            Dim undated = move("ph_dev1_nodate.cap")
            Assert.Equal(Svc.FileType.NA, undated.IntFileType)
            ' Only the undated file stays in the inbox: the flag file and the duplicate are deleted.
            Assert.Equal({Path.Combine(a.Inbox, "ph_dev1_nodate.cap")}, Directory.GetFiles(a.Inbox))
        End Using
    End Sub
End Class
