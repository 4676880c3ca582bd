Imports System.Windows.Forms

''' <summary>
''' The jobs on files picked by hand (File and Action menus), run by the site Manual into AppPath.
''' </summary>
Public Class ManualTests
    Implements IDisposable

    Private ReadOnly ix As New Ix()
    Private ReadOnly caps As String
    Private ReadOnly form As Form

    Public Sub New()
        ix.Site("Manual", True)
        caps = ix.Sb.Folder("caps")
        form = ix.Start("-batch")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ix.Dispose()
    End Sub

    Private Function Cap(ByVal name As String, ByVal t As Date, ByVal ParamArray calls() As String) As String
        Dim f As String = Path.Combine(caps, name & "_" & Format(t, "yyyyMMddHHmmss") & ".cap")
        Inputs.Pcap(f, t, calls, calls.Length > 1)
        Return f
    End Function

    ''' <summary>The records of a capture: their times in microseconds.</summary>
    Private Shared Function Times(ByVal file As String) As List(Of Long)
        Dim b() As Byte = IO.File.ReadAllBytes(file)
        Dim t As New List(Of Long)
        Dim i As Integer = 24
        While i < b.Length
            t.Add(BitConverter.ToUInt32(b, i) * 1000000L + BitConverter.ToUInt32(b, i + 4))
            i += 16 + BitConverter.ToInt32(b, i + 8)
        End While
        Return t
    End Function

    <Fact>
    Public Sub OpenCap_ShowsAndStoresTheCalls()
        Dialogs.Files(Cap("a", Ix.T0, "c1@x", "c2@x"))
        ix.Click("mnuOpenCAPs")
        Assert.True(App.WaitUntil(Function() ix.Log().Contains("Manually processed 1 files"), 30000), ix.Log())
        Assert.Equal(2, ix.Grid("AuxCallID").Rows.Count)
        Assert.Equal(3, File.ReadAllLines(Path.Combine(ix.Data, "AuxCallID.csv")).Length)
        Assert.Equal({"c1@x", "c2@x"}, Ix.Query(ix.Db("Manual", "RG"), "select CallID from AuxCallID order by CallID").Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub GridMenus_WorkAtEveryRightClick_ClearAllTabsLeavesSiteStatus()
        Dialogs.Files(Cap("a", Ix.T0, "c1@x", "c2@x"))
        ix.Click("mnuOpenCAPs")
        Assert.True(App.WaitUntil(Function() ix.Log().Contains("Manually processed 1 files"), 30000), ix.Log())
        ' Each right click builds its menu anew from the same items: Delete Tab, clicked in each.
        For Each title In {"AuxCallID", "AuxQ931Calls"}
            ix.Mouse(title, 1, 0, MouseButtons.Right)
            ix.MouseClick("mnuDeleteTab")
            Assert.True(App.WaitUntil(Function() Not ix.Tabs().Contains(title), 10000), title & " | " & String.Join("|", ix.Tabs()))
        Next
        ix.Click("mnuClearTabs")
        Assert.True(App.WaitUntil(Function() ix.Tabs().SequenceEqual({"Site Status"}), 10000), String.Join("|", ix.Tabs()))
    End Sub

    <Fact>
    Public Sub AnalyzeCstaTcp_TakesMessagesFromPort1040AsSent()
        Dim msg = Function(xml As String) B(0, 0, 0, 8 + xml.Length).Concat(Text.Encoding.ASCII.GetBytes("0001" & xml)).ToArray()
        Dim f As String = Path.Combine(caps, "csta.cap")
        Inputs.Pcap(f, Ix.T0, New List(Of Byte()) From {
            Inputs.Frame("10.4.4.1", "10.4.4.2", 1040, msg("<MakeCall><callingDevice>2001</callingDevice></MakeCall>"), True),
            Inputs.Frame("10.4.4.2", "10.4.4.1", 2000, msg("<MakeCallResponse><callID>7</callID></MakeCallResponse>"), True)})
        Dialogs.Files(f)
        ix.Click("mnuAnalyzeCSTACap")
        Dim csv As String = Path.Combine(ix.Data, "Ixlaria_csta.csv")
        Assert.True(App.WaitUntil(Function() ix.Log().Contains("Complete with Analyse TCP CSTA"), 20000), ix.Log())
        Assert.Equal({"Send MakeCall", "Recv MakeCallResponse"}, File.ReadAllLines(csv).Skip(1).Select(Function(l) l.Split(","c)(2) & " " & l.Split(","c)(3)))
    End Sub

    <Fact>
    Public Sub BatchMenus_DropAndCreateTheManualSitesDatabase_AddItsSipContexts()
        File.WriteAllText(Path.Combine(ix.Sb.Folder("in", "manual", "SIP"), "sip_" & Format(Ix.T0, "yyyyMMddHHmmss") & ".log"),
            "Context 1" & vbLf & "Call ID = ctx1@x" & vbLf & "Creation Time (" & CLng((Ix.T0 - #1/1/1970#).TotalSeconds) & ")" & vbLf &
            "Current Call State (Connected)" & vbLf & "Session State = Active" & vbLf)
        ix.Click("mnuDropAndCreateDB")
        Assert.True(App.WaitUntil(Function() ix.Log().Contains("Will Drop and Create Database -> Manual with DBType=SQLite"), 20000), ix.Log())
        ix.Click("mnuAddSIPContext")
        Assert.True(App.WaitUntil(Function() ix.Log().Contains("Complete context update"), 20000), ix.Log())
        Assert.Equal("ctx1@x", Ix.Query(ix.Db("Manual", "H8K"), "select CallID from Contexts").Single()(0))
    End Sub

    <Fact>
    Public Sub MalformedCapture_IsReportedAndGivesNoCalls()
        Dim f As String = Cap("bad", Ix.T0, "c1@x")
        Dim b() As Byte = File.ReadAllBytes(f)
        b(36) = CByte(b(36) Xor 1)
        File.WriteAllBytes(f, b)
        Dialogs.Files(f)
        ix.Click("mnuOpenCAPs")
        Assert.True(App.WaitUntil(Function() ix.Log().Contains("Manually processed 1 files"), 30000), ix.Log())
        Assert.Contains("Octets and Length not identical in frame 0", ix.Log())
        Assert.Null(ix.Grid("AuxCallID"))
    End Sub

    <Fact>
    Public Sub SortAndMerge_WritesBothCapturesInTimeOrder_AddWithOffsetShiftsTheAddedOne()
        Dim a As String = Cap("a", Ix.T0, "c1@x", "c2@x")
        Dim b As String = Cap("b", Ix.T0.AddSeconds(3), "c3@x")
        Dim merged As String = Path.Combine(ix.Data, "Merged.cap")
        Dialogs.Files(a, b)
        ix.Click("mnuSortMergeCap")
        Assert.True(App.WaitUntil(Function() ix.Calls.Contains("Merged.cap"), 20000), ix.Log())
        Dim t As List(Of Long) = Times(merged)
        Assert.Equal(21 + 7, t.Count)
        Assert.Equal(t.OrderBy(Function(x) x), t)

        Dialogs.Input("2.5")
        Dialogs.Files(b)
        ix.Click("mnuAddwithOffset")
        Dim first As Long = CLng((Ix.T0.AddSeconds(3 + 2.5) - #1/1/1970#).TotalSeconds * 1000000)
        Assert.True(App.WaitUntil(Function() File.Exists(merged) AndAlso Times(merged).Count = 35, 20000), ix.Log())
        t = Times(merged)
        Assert.Equal(t.OrderBy(Function(x) x), t)
        Assert.Contains(first, t)

        ix.Click("mnuActionClearMerge")
        Assert.True(App.WaitUntil(Function() Not File.Exists(merged), 10000))
    End Sub

    <Fact>
    Public Sub OpenRtt_ShowsTheCallAndWritesItsCapture_ConvertToText_DumpsTheRecords()
        Dim f As String = Path.Combine(caps, "oprtt_trace.raw." & Format(Ix.T0, "yyyyMMddHHmmss") & ".000.log")
        Inputs.Rtt(f, Ix.T0, "r1@x")
        Dialogs.Files(f)
        ix.Click("mnuOpenRTT")
        Assert.True(App.WaitUntil(Function() ix.Log().Contains("Manually processed 1 files"), 30000), ix.Log())
        Assert.Equal("r1@x", App.OnUi(form, Function() ix.Grid("CallID").Item("CallID", 0).Value.ToString))
        ix.Click("mnuViewLastCAPFile")
        Dim msg As String = Path.Combine(ix.Data, "Ixlaria_Msg.cap")
        Assert.True(App.WaitUntil(Function() ix.Calls.Contains("wireshark " & msg), 10000), String.Join("|", App.Seen))
        Assert.Equal(7, Times(msg).Count)

        Dialogs.Files(f)
        ix.Click("mnuRTTtoText")
        Dim dump As String = Path.Combine(ix.Data, "RTTDump.csv")
        Dim sip = Function() If(File.Exists(dump), File.ReadAllLines(dump).Count(Function(l) l.Contains(",OP_RTT,SIP_") AndAlso l.Contains("Call-ID: r1@x | CSeq")), 0)
        Assert.True(App.WaitUntil(Function() sip() = 7, 20000), ix.Log())
    End Sub

    <Fact>
    Public Sub MakeWireshark_OfOneCallsRow_CapturesThatCallOnly()
        Dim f As String = Path.Combine(caps, "oprtt_trace.raw." & Format(Ix.T0, "yyyyMMddHHmmss") & ".000.log")
        Inputs.Rtt(f, Ix.T0, "r1@x", "r2@x")
        Dialogs.Files(f)
        ix.Click("mnuOpenRTT")
        Assert.True(App.WaitUntil(Function() ix.Log().Contains("Manually processed 1 files"), 30000), ix.Log())
        Dim row As Integer = App.OnUi(form, Function() ix.Grid("CallID").Rows.Cast(Of DataGridViewRow)().First(Function(r) r.Cells("CallID").Value.ToString = "r2@x").Index)
        ix.Mouse("CallID", App.OnUi(form, Function() ix.Grid("CallID").Columns("CallID").Index), row, MouseButtons.Right)
        ix.MouseClick("mnuMakeWireShark")
        Dim cap As String = Path.Combine(ix.Data, "WireShark.cap")
        Assert.True(App.WaitUntil(Function() ix.Calls.Contains("wireshark " & cap), 20000), ix.Log())
        Dim records As String = Text.Encoding.ASCII.GetString(File.ReadAllBytes(cap))
        Assert.Equal(7, Times(cap).Count)
        Assert.Equal(7, Text.RegularExpressions.Regex.Matches(records, "Call-ID: r2@x").Count)
        Assert.DoesNotContain("r1@x", records)
    End Sub
End Class
