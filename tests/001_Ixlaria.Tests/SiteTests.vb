Imports System.Windows.Forms

''' <summary>
''' The automatic jobs: sites under AppPath run by the program's timer, their tables, the files they
''' write and what they tell the File Agent.
''' </summary>
Public Class SiteTests

    <Fact>
    Public Sub LegacySite_RunsCaptureRttAndCallRecords_IntoItsTablesFilesAndQueue()
        Using ix As New Ix()
            Dim dir As String = ix.Site("Site1", True, "Password=pw4site1")
            Dim rtt As String = "oprtt_trace.raw." & Format(Ix.T0, "yyyyMMddHHmmss") & ".000.log"
            Inputs.Pcap(Path.Combine(dir, "rg", "rg_" & Format(Ix.T0, "yyMMddHHmmss") & ".cap"), Ix.T0, {"c1@x", "c2@x"})
            Inputs.Rtt(Path.Combine(dir, rtt), Ix.T0, "r1@x")
            Dim cdrFile As String = Path.Combine(dir, "cdr", "cdr-" & Format(Ix.T0, "yyyyMMdd\tHHmmss") & "-0000-000001.bf")
            Inputs.Cdr(cdrFile, Ix.T0, 0, 1, 0)
            ' A short record line after the first record: the records after it are still read.
            Dim cdrLines As List(Of String) = File.ReadAllLines(cdrFile).ToList()
            cdrLines.Insert(9, "9")
            File.WriteAllLines(cdrFile, cdrLines)
            ix.Start("-auto", "-device=H8K,RG", "-timegapms=500")
            Assert.True(App.WaitUntil(Function() ix.Log().Contains("Complete with CDRs"), 60000), ix.Log())

            ' The capture: both SIP calls and the Q.931 call, of the RG, answered.
            Dim rg As String = ix.Db("Site1", "RG")
            Assert.Equal({"c1@x|Answered|2001|3001", "c2@x|Answered|2001|3001"},
                         Ix.Query(rg, "select CallID, Disposition, DNA, DNB from AuxCallID order by CallID").Select(Function(r) String.Join("|", r)))
            Assert.Equal("Answered|16|FBCDOPQ", String.Join("|", Ix.Query(rg, "select Disposition, Cause, Signature from AuxQ931Calls").Single()))
            ' The trace: the H8K's call, and the answered call counted in its quarter hour of the day's 96.
            Dim h8k As String = ix.Db("Site1", "H8K")
            Assert.Equal("r1@x|ABCDEFD", String.Join("|", Ix.Query(h8k, "select CallID, Signature from CallID").Single()))
            Dim slot As String = Format(Ix.T0.Date.AddMinutes(15 * Math.Floor(Ix.T0.TimeOfDay.TotalMinutes / 15)), "yyyy-MM-dd HH:mm:ss")
            Assert.Equal(96, Ix.Query(h8k, "select * from Interval").Count)
            Assert.Equal("1", Ix.Query(h8k, "select Answered from Interval where Date = '" & slot & "'").Single()(0))
            ' The call records: the two origination records of the file.
            Dim cdr As String = ix.Db("Site1", "CDR")
            Assert.Equal({"1", "3"}, Ix.Query(cdr, "select Record_Number from CDRs order by Record_Number").Select(Function(r) r(0)))

            ' The inputs moved into the day's folders, the batch's capture and events kept there.
            Dim day As String = Path.Combine(dir, Format(Ix.T0, "yyyy_MM_dd"))
            Assert.True(File.Exists(Path.Combine(day, rtt)))
            Assert.Single(Directory.GetFiles(Path.Combine(day, "Cap"), "Cap_*.cap.gz"))
            Assert.Single(Directory.GetFiles(Path.Combine(day, "rg", "Events"), "Events_*.csv.gz"))
            ' The File Agent hears of each processed file by its name's hash, the H8K named OSV.
            Dim queued As String = File.ReadAllText(Directory.GetFiles(ix.Queue, "FileAgent_Site1_OSV_processed_*.fa").Single())
            Assert.Equal(rtt.ToLower.GetHashCode.ToString, queued.Trim)
            Assert.Single(Directory.GetFiles(ix.Queue, "FileAgent_Site1_RG_processed_*.fa"))
            Assert.Single(Directory.GetFiles(ix.Queue, "FileAgent_Site1_CDR_processed_*.fa"))
            ' The options are logged without the database password.
            Assert.Contains("opts=", ix.Log())
            Assert.DoesNotContain("pw4site1", ix.Log())
        End Using
    End Sub

    <Fact>
    Public Sub ForcedDailyCleanup_DeletesTheRowsDayFoldersAndDatabasesOlderThanCleanDaysinRear()
        Using ix As New Ix()
            Dim dir As String = ix.Site("Site1", True, "DBPartition=1", "DaysinRear=20")
            For Each t In {Ix.T0.AddDays(-12), Ix.T0}
                Inputs.Pcap(Path.Combine(dir, "rg", "rg_" & Format(t, "yyMMddHHmmss") & ".cap"), t, {Format(t, "MMdd") & "@x"}, False)
            Next
            ' A day's folder and a dated database of 2020; the site's own database has no date.
            Dim oldDir As String = ix.Sb.Folder("in", "site1", "2020_01_01")
            Dim oldDb As String = ix.Sb.WriteFile(Path.Combine("db", "Site1", "site1_RG_2020_01_01.db3"), "")
            ix.Start("-auto", "-device=RG")
            Dim db As String = Path.Combine(ix.Sb.Root, "db", "Site1", "site1_RG.db3")
            Dim calls = Function() Ix.Query(db, "select CallID from AuxCallID order by Start").Select(Function(r) r(0)).ToArray()
            ' The batch makes the database file before its tables.
            Dim made = Function() File.Exists(db) AndAlso Ix.Query(db, "select name from sqlite_master where name = 'AuxCallID'").Count = 1
            Assert.True(App.WaitUntil(Function() made() AndAlso calls().Length = 2, 60000), ix.Log())
            ix.Click("mnuForceAutoClean")
            Assert.True(App.WaitUntil(Function() calls().Length = 1, 60000), ix.Log())
            Assert.Equal(Format(Ix.T0, "MMdd") & "@x", calls()(0))
            Assert.True(App.WaitUntil(Function() Not Directory.Exists(oldDir) AndAlso Not File.Exists(oldDb), 10000), ix.Log())
            Assert.True(File.Exists(db))
        End Using
    End Sub

    <Fact>
    Public Sub FileAgentSite_RunsThePendingFilesOfTheFilesTable_AndQueuesThemProcessed()
        Using ix As New Ix()
            ' The day's folder, where the File Agent moves the files it records, and a file recorded elsewhere.
            Directory.CreateDirectory(Path.Combine(ix.Site("Site1", False), Format(Ix.T0, "yyyy_MM_dd")))
            Dim rtt As String = Path.Combine(ix.Sb.Folder("Traces"), "oprtt_trace.raw." & Format(Ix.T0, "yyyyMMddHHmmss") & ".000.log")
            Inputs.Rtt(rtt, Ix.T0, "r1@x")
            ' The File Agent's (012) record of the file: the Files table of its OSV (H8K) files database.
            Ix.Query(Path.Combine(ix.Sb.Folder("db", "Site1"), "site1_OSV_Files.db3"),
                     "create table Files (""Index"" integer primary key autoincrement, File text, File_Date datetime, Device text, HSCode integer, Status text); " &
                     "insert into Files (File, File_Date, Device, Status) values ('" & rtt & "', '" & Format(Ix.T0, "yyyy-MM-dd HH:mm:ss") & "', 'OSV', 'Pending')")
            ' A table of an older layout, without its last column: it gets the column and keeps its row.
            Ix.Query(ix.Db("Site1", "H8K"), "create table IPAddress (Idx integer primary key autoincrement, IPType varchar(16), IPName varchar(32)); insert into IPAddress (IPType, IPName) values ('Net', 'Branch1')")
            ix.Start("-auto", "-device=H8K")
            Assert.True(App.WaitUntil(Function() ix.Log().Contains("Complete Batch for H8K"), 60000), ix.Log())
            Assert.Equal("Branch1|", String.Join("|", Ix.Query(ix.Db("Site1", "H8K"), "select IPName, Address from IPAddress").Single()))
            Assert.Equal("r1@x", Ix.Query(ix.Db("Site1", "H8K"), "select CallID from CallID").Single()(0))
            Assert.Equal(Path.GetFileName(rtt).ToLower.GetHashCode.ToString, File.ReadAllText(Directory.GetFiles(ix.Queue, "FileAgent_Site1_OSV_processed_*.fa")(0)).Trim)
        End Using
    End Sub

    <Fact>
    Public Sub GridMenus_DisplayATablesRows_FilterThem_EditASitesOption()
        Using ix As New Ix()
            Dim dir As String = ix.Site("Site1", True)
            Inputs.Rtt(Path.Combine(dir, "oprtt_trace.raw." & Format(Ix.T0, "yyyyMMddHHmmss") & ".000.log"), Ix.T0, "r1@x")
            ix.Start("-auto", "-device=H8K")
            Assert.True(App.WaitUntil(Function() ix.Log().Contains("Complete Batch for H8K"), 60000), ix.Log())
            ix.Click("mnuStopAllBatches")
            ix.Click("mnuRapidStatAll")
            Assert.True(App.WaitUntil(Function() ix.Log().Contains("Rapid Stat Complete"), 30000), ix.Log())

            Dim row = Function(tab As String, name As String) App.OnUi(ix.Form, Function() ix.Grid(tab).Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells(0).Value) = name).Index)
            ix.Mouse("DB Table", 1, row("DB Table", "CallID"), MouseButtons.Right)
            ix.Click("mnuDisplayTable")
            Assert.True(App.WaitUntil(Function() ix.Grid("Site1-CallID") IsNot Nothing, 10000), ix.Log())
            Assert.Equal("r1@x", App.OnUi(ix.Form, Function() ix.Grid("Site1-CallID").Item("CallID", 0).Value.ToString))

            Dialogs.Press("frmFilterList", Sub(f) CType(f.Controls.Find("dgv_filter", True)(0), DataGridView).Rows(0).Cells(0).Selected = True, "OK")
            ix.Mouse("Site1-CallID", 1, -1, MouseButtons.Right)
            Assert.True(App.WaitUntil(Function() ix.Grid("Selected Data") IsNot Nothing, 10000), ix.Log())
            Assert.Equal(1, App.OnUi(ix.Form, Function() ix.Grid("Selected Data").Rows.Count))

            Dialogs.Input("7")
            ix.Mouse("Options", 1, row("Options", "FilesEachCycle"), MouseButtons.Right)
            ix.Click("mnuEditData")
            Dim config As String = Path.Combine(ix.Data, "Site1", "config.ini")
            Assert.True(App.WaitUntil(Function() App.ReadShared(config).Contains("FilesEachCycle=7" & vbLf), 10000), App.ReadShared(config))

            ' The site's own options dialog, opened from its Site Status row, shows and keeps the file's values.
            ix.Mouse("Site Status", 0, 0, MouseButtons.Left)
            Dialogs.Press("Options for site Site1", Nothing, "OK")
            ix.Click("mnuBatchOptions")
            Assert.True(App.WaitUntil(Function() ix.Log().Contains("Hit OK for Options=Options for site Site1"), 10000), ix.Log())
            Assert.Contains("DBName=Site1" & vbLf, File.ReadAllText(config))
            Assert.Contains("FilesEachCycle=7" & vbLf, File.ReadAllText(config))
        End Using
    End Sub
End Class
