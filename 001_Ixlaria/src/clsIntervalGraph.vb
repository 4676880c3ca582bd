' Draws three line charts of interval statistics (call counts, packet counts, registrations) for
' one IP address and one date range, and lets keys step through dates, IP addresses and range
' modes. The constructor picks the query database and the defaults. Graph(DB, Tabc) builds the
' date and IP cursors and then draws. Control turns each key into a cursor move and a redraw. The
' View setter rewrites the shared fields c_Columns, c_Title, c_YAxis and c_Colors, which both
' MakeIntervalSQL and CreateIntervalChart read, so View must be set before each query and chart.
' Control does nothing useful until Graph(DB, Tabc) has run, because only that method creates
' c_Date and c_IP.
Option Compare Text
Option Explicit On
Option Strict On
Imports ZedGraph
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

Public Class clsIntervalGraph
    Dim c_DB As DataBase
    Dim c_Type As ViewType
    Dim c_Interval As IntervalType
    Dim c_Title As String
    Dim c_YAxis As String
    Dim c_Columns() As String
    Dim c_TabC As TabControl
    Dim c_Date As clsDates
    Dim c_IP As clsIPAddress
    Dim c_Colors() As Color
    ''' <summary>
    ''' Column order sets both the SELECT order and the curve order: column i comes back at row
    ''' position i+1, after Date, and is drawn in c_Colors(i). Because of this, c_Colors needs at
    ''' least as many entries as c_Columns.
    ''' </summary>
    Public Property View() As ViewType
        Get
            Return c_Type
        End Get
        Set(ByVal Value As ViewType)
            c_Type = Value
            Select Case Value
                Case ViewType.CallData
                    c_Columns = InitArray("Total", "Answered", "Abandoned", "Incomplete", "ErroredCalls")
                    c_Title = "Summary of Calls for "
                    c_YAxis = "Calls"
                    c_Colors = {Color.Blue,
                                    Color.Green,
                                    Color.Red,
                                    Color.Black,
                                    Color.Chocolate}

                Case ViewType.PerfData
                    c_Columns = InitArray("PacketsSent", "PacketsRecv")
                    c_Title = "Summary of Performance Data for "
                    c_YAxis = "Packets"
                    c_Colors = {Color.Blue,
                        Color.Green,
                        Color.Red,
                        Color.Black,
                        Color.Chocolate}

                Case ViewType.Registrations
                    c_Columns = InitArray("RegisteredLines")
                    c_Title = "Summary of Registrations for "
                    c_YAxis = "Registrations"
                    c_Colors = {Color.Black}

            End Select
        End Set
    End Property

    Public Property Interval() As IntervalType
        Get
            Return c_Interval
        End Get
        Set(ByVal Value As IntervalType)
            c_Interval = Value
        End Set
    End Property

    ''' <summary>
    ''' Queries for the charts go to the database returned here, while the date and IP lists are
    ''' read from the DataBase passed to Graph.
    ''' </summary>
    Public Sub New(ByVal Options As clsBatch.clsBatchOptions)
        c_DB = GetDB("IntervalGraph", Options, DevType.H8K)
        View = ViewType.CallData
        Interval = IntervalType.AllData
    End Sub

    ''' <summary>
    ''' When graphing is disabled, c_TabC stays Nothing, so every later Control call returns True
    ''' without touching c_Date or c_IP.
    ''' </summary>
    Friend Sub Graph(ByVal DB As DataBase, ByVal Tabc As TabControl)
        If Not GraphingEnabled() Then
            Exit Sub
        End If
        c_TabC = Tabc
        c_IP = New clsIPAddress(DB)
        c_Date = New clsDates(DB)
        Graph(c_Date.Cur_Date)
    End Sub

    ''' <summary>
    ''' Enter redraws the current selection without moving any cursor. Any other key is applied and
    ''' then always followed by a redraw, even an unrecognised key. The return value only tells the
    ''' caller whether the key was recognised, and DB is closed after the redraw.
    ''' </summary>
    Friend Function Control(ByVal DB As DataBase, ByVal e As System.Windows.Forms.Keys) As Boolean
        Dim ret As Boolean = True
        If c_TabC Is Nothing Then Return True
        If e = Keys.Enter Then
            Log("Refresh Graph " & Interval.ToString & " Date=" & CStr(c_Date.Cur_Date))
            Graph(c_Date.Cur_Date)
            Return True
        End If

        Select Case e
            Case System.Windows.Forms.Keys.PageUp
                c_Date.GetNextDay(1)
            Case System.Windows.Forms.Keys.PageDown
                c_Date.GetNextDay(-1)
            Case System.Windows.Forms.Keys.Left
                c_Date.GetNextDay(-1)
            Case System.Windows.Forms.Keys.Right
                c_Date.GetNextDay(1)
            Case System.Windows.Forms.Keys.Home
                ' Home resets everything at once: the newest date, the first IP entry, the call
                ' view and the whole-day range.
                c_Date.Home()
                c_IP.Home()
                View = ViewType.CallData
                Interval = IntervalType.EntireDay
            Case System.Windows.Forms.Keys.Up
                c_IP.GetNextIP(-1)
            Case System.Windows.Forms.Keys.Down
                c_IP.GetNextIP(1)
            Case Keys.F1
                Interval = IntervalType.BusinessHours
            Case Keys.F2
                Interval = IntervalType.EntireDay
            Case Keys.F3
                Interval = IntervalType.AllData
            Case Else
                ret = False

        End Select

        ' DataPoints is the row count of the last (registrations) query. It is zero only when the
        ' call-data query returned nothing or the registrations query was empty.
        Dim DataPoints As Integer
        Log("Update Graph " & Interval.ToString & " Date=" & CStr(c_Date.Cur_Date))
        DataPoints = Graph(c_Date.Cur_Date)
        If DataPoints = 0 Then
            Log("No Data for Graph Date " & CStr(c_Date.Cur_Date) & " " & View.ToString & " " & Interval.ToString & " " & c_IP.Cur_IP)
            Beep()
        End If
        DB.Close()
        Return ret
    End Function

    ''' <summary>
    ''' Runs three queries in a fixed order, setting View before each so that MakeIntervalSQL and
    ''' CreateIntervalChart see the matching columns, title and colours. Only an empty call-data
    ''' result stops the method early, and in that case no tab is redrawn.
    ''' </summary>
    Private Function Graph(ByVal d As Date) As Integer
        Dim DT As DataTable
        Dim lowday As Date
        View = ViewType.CallData
        DT = c_DB.DBtoDT(MakeIntervalSQL(d), "Interval")
        If DT Is Nothing OrElse DT.Rows.Count <= 0 Then
            Log("No Data to Graph")
            Return 0
        End If

        lowday = c_Date.LowDay
        CreateIntervalChart(SetupUniqueTabGraph(ViewType.CallData), DT)

        '       === Perf now
        View = ViewType.PerfData
        DT = c_DB.DBtoDT(MakeIntervalSQL(d), "Interval")
        CreateIntervalChart(SetupUniqueTabGraph(ViewType.PerfData), DT)

        '       === Registrations now
        View = ViewType.Registrations
        DT = c_DB.DBtoDT(MakeIntervalSQL(d), "Interval")
        CreateIntervalChart(SetupUniqueTabGraph(ViewType.Registrations), DT)
        ' Brings the call-data tab to the front after all three charts have been rebuilt.
        Tabs.SelectTab("CallData")
        Return DT.Rows.Count
    End Function

    ''' <summary>
    ''' For PerfData the base text is "Select %cDate,%cPacketsSent,%cPacketsRecv from %tInterval
    ''' where %cIP like '%v' ". The loop leaves a comma after the last column, and RemoveLast is
    ''' applied to it before the FROM clause is added.
    ''' </summary>
    Private Function MakeIntervalSQL(ByVal d As Date) As String
        Dim SQL = "Select %cDate,"
        Dim col As String
        For Each col In c_Columns
            SQL &= "%c" & col & ","
        Next
        SQL = RemoveLast(SQL) & " from %tInterval where %cIP like '%v' "
        Select Case c_Interval
            Case IntervalType.AllData
                ' AllData passes only the IP, so every date in the table is returned.
                SQL = FormSQL(SQL, c_IP.Cur_IP)

            Case IntervalType.BusinessHours
                ' The date d is passed twice, once for each '%y'. Rows from 08:00:00 are included
                ' and rows from 18:00:00 on are excluded.
                SQL = FormSQL(SQL & " and %cDate >= '%y 08:00:00' and %cDate < '%y 18:00:00'", c_IP.Cur_IP, d, d)

            Case IntervalType.EntireDay
                SQL = FormSQL(SQL & " and %rDate", c_IP.Cur_IP, d, d)
        End Select
        Return SQL
    End Function

    ''' <summary>
    ''' Clearing the zoom stack and the curve list makes each call replace the previous chart
    ''' instead of adding to it. Any exception is logged and swallowed, which can leave the pane
    ''' partly updated.
    ''' </summary>
    Private Sub CreateIntervalChart(ByVal zgc As ZedGraphControl, ByVal DT As DataTable)
        Dim Text As String
        Dim myPane As GraphPane
        Dim g As Graphics
        Dim i As Integer
        Dim myCurve As LineItem
        Dim list() As PointPairList
        Dim xval As XDate
        Dim row As DataRow
        Dim yval As Double
        Dim yv, idr As Integer
        Dim NumPts As Integer

        Try

            ReDim list(UBound(c_Columns))
            xval = New XDate

            myPane = zgc.GraphPane
            zgc.GraphPane.ZoomStack.Clear()
            zgc.GraphPane.CurveList.Clear()
            g = zgc.CreateGraphics

            zgc.GraphPane.XAxis.ResetAutoScale(zgc.GraphPane, g)
            zgc.GraphPane.YAxis.ResetAutoScale(zgc.GraphPane, g)
            g.Dispose()

            ' The title date comes from the first row's Date column. For AllData it is replaced by
            ' fixed text.
            Text = Format(GetDay(DT.Rows(0).Item(0).ToString), "MMMM dd, yyyy")
            Select Case c_Interval
                Case IntervalType.AllData
                    Text = "all Data in Data Base"
                Case IntervalType.BusinessHours
                    Text = "Business hours on " & Text
                Case IntervalType.EntireDay
                    Text = "all Day on " & Text
            End Select
            myPane.Title.Text = c_Title & Text & " for IP Address " & c_IP.Cur_IP

            myPane.XAxis.Title.Text = "Date"
            myPane.YAxis.Title.Text = c_YAxis
            myPane.XAxis.Scale.Format = "hh:mm:ss tt" & vbCrLf & "MM-dd"
            myPane.YAxis.Scale.Min = 0
            myPane.YAxis.Scale.MaxAuto = True
            For yv = 0 To UBound(c_Columns)
                list(yv) = New PointPairList
            Next
            NumPts = DT.Rows.Count


            ' Each row gives one point per column, all at the same x value: the row's Date
            ' converted to an XDate double.
            For Each row In DT.Rows
                xval = CDate(row("Date").ToString)
                yval = xval.XLDate
                For idr = 0 To UBound(c_Columns)
                    ' A DBNull value is written back into the DataTable as 0, so the curve shows a
                    ' zero instead of failing in CDbl.
                    If row(idr + 1) Is DBNull.Value Then row(idr + 1) = CInt(0)
                    list(idr).Add(yval, CDbl(row(idr + 1)))
                Next
            Next

            For i = 0 To UBound(c_Columns)
                ' Sorting by x is needed because the query has no ORDER BY.
                list(i).Sort()
                myCurve = myPane.AddCurve(c_Columns(i), list(i), c_Colors(i), SymbolType.None)
            Next

            myPane.Chart.Fill = New Fill(Color.White, Color.FromArgb(255, 255, 166), 45.0F)
            ' DateAsOrdinal spaces points by their index rather than by elapsed time, so gaps
            ' between samples take no room on the axis.
            myPane.XAxis.Type = AxisType.DateAsOrdinal

            zgc.AxisChange()
            zgc.Refresh()
        Catch ex As Exception
            Log("CreateIntervalChart", ex, "")
        End Try
    End Sub


    ''' <summary>
    ''' Keeps an ordered list of IP targets with a movable cursor. Entry 0 is always the IP8
    ''' default, and the later entries come from the IPAddress table: column 2 holds the name and
    ''' column 3 holds an address, optionally with a "/prefix".
    ''' </summary>
    Public Class clsIPAddress
        Structure TypeIP
            Dim Name As String
            Dim Orig_Addr As String
            Dim Addr As String
            Dim In_Clause As String
        End Structure

        Dim c_IPs As List(Of TypeIP)
        Dim c_IP_Index As Integer = 0
        Public Cur_IP As String

        Friend Sub New(ByVal DB As DataBase)
            Dim DT As DataTable
            Dim dr As DataRow
            ' TypeIP is a structure, so each Add stores a copy, and reusing one variable for every
            ' row is fine.
            Dim ip As New TypeIP
            If c_IPs IsNot Nothing Then Exit Sub
            c_IPs = New List(Of TypeIP)

            ip.Addr = IP8
            ip.Name = "hiPath 8000"
            ip.Orig_Addr = IP8
            ip.In_Clause = FormSQLINStr(SubnettoLikeStrs(IP8))
            c_IPs.Add(ip)
            Cur_IP = IP8

            DT = DB.DBtoDT("IPAddress")
            If DT Is Nothing Then
                Exit Sub
            End If
            For Each dr In DT.Rows
                ip.Orig_Addr = dr(3).ToString
                ip.Addr = GetSubstr(dr(3).ToString, "", "/")
                ' An address with no "/" keeps its whole text.
                If ip.Addr = "" Then ip.Addr = ip.Orig_Addr
                ip.Name = dr(2).ToString
                ip.In_Clause = FormSQLINStr(SubnettoLikeStrs(dr(3).ToString))
                c_IPs.Add(ip)
            Next
            c_IP_Index = 0
            Cur_IP = IP8
        End Sub

        ''' <summary>
        ''' Moves by Delta and clamps at the ends. Example: with 3 entries at index 2, Delta 1 gives
        ''' 3, which is clamped back to 2. The clamp only acts for a Delta of 1 or -1.
        ''' </summary>
        Public Sub GetNextIP(ByVal Delta As Integer)
            c_IP_Index += Delta
            If c_IP_Index < 0 Or c_IP_Index > c_IPs.Count - 1 Then
                If Delta = 1 Then c_IP_Index = c_IPs.Count - 1
                If Delta = -1 Then c_IP_Index = 0
            End If
            Cur_IP = c_IPs(c_IP_Index).Addr
        End Sub

        Public Sub Home()
            c_IP_Index = 0
            Cur_IP = c_IPs(0).Addr
        End Sub

        Private Function SubnettoLikeStrs(ByVal s As String) As List(Of String)

            Dim buf() As String
            Dim blocks As Integer
            Dim m_addr, block_size, hostmask, allones, start_addr As Long
            Dim ret As New List(Of String)

            buf = Split(s, "/")
            ' Text without exactly one "/" is returned unchanged as a single entry.
            If buf.Length <> 2 Then
                ret.Add(buf(0))
                Return ret
            End If
            m_addr = IPtoLng(buf(0))
            blocks = CInt(buf(1))
            block_size = CLng(2 ^ (32 - blocks))
            allones = CLng((2 ^ 32) - 1)
            ' Multiplying by 2^(32-prefix) shifts the all-ones value left. The And then drops the
            ' bits above bit 31, which leaves the network mask.
            hostmask = (allones * CLng(2 ^ (32 - blocks))) And allones

            start_addr = 1
            Dim likestr As String = ""
            ' Prefixes of 4 or less, or above 32, are logged and the bare address is returned.
            If blocks > 32 Or blocks <= 4 Then
                Log("Invalid Subnet Mask count" & s)
                ret.Add(buf(0))
                Return ret
            End If
            If blocks <= 24 And blocks > 16 Then
                start_addr = 256
                likestr = ".0"
            End If
            If blocks <= 16 And blocks > 8 Then
                start_addr = 65536
                likestr = ".0.0"
            End If
            If blocks <= 8 And blocks > 0 Then
                start_addr = 16777216
                likestr = ".0.0.0"
            End If
            Dim a As Long
            For a = (hostmask And m_addr) To ((hostmask And m_addr) + block_size - 1) Step start_addr
                If likestr = "" Then
                    ret.Add(UinttoIP(a))
                Else
                    Dim ipstr As String = UinttoIP(a)
                    ' Every address on the stepped loop has zero host octets, so dropping the text
                    ' of likestr and adding ".%" keeps only the network octets.
                    ret.Add(ipstr.Substring(0, ipstr.Length - likestr.Length) & ".%")
                End If
            Next
            Return ret
        End Function
    End Class

    ''' <summary>
    ''' Keeps the distinct file dates in ascending order, with a cursor that starts at the newest
    ''' date. If the list is empty, the constructor leaves every date field at its default value.
    ''' </summary>
    Public Class clsDates
        Dim c_Dates As List(Of String)
        Dim c_Index As Integer = 0
        Public HighDay As Date
        Public LowDay As Date
        Public Cur_Date As Date

        Friend Sub New(ByVal db As DataBase)
            Dim SQL As String
            SQL = FormSQL("SELECT distinct date(%cFile_Date) FROM %tFiles group by %cFile_Date ORDER BY date(%cFile_Date)")
            c_Dates = DTtoList(db.DBtoDT(SQL, "Files"), 0)
            If c_Dates.Count = 0 Then Exit Sub
            HighDay = CDate(c_Dates.Item(c_Dates.Count - 1))
            LowDay = CDate(c_Dates.Item(0))
            Cur_Date = HighDay
            c_Index = c_Dates.Count - 1
        End Sub

        Public Sub Home()
            Cur_Date = HighDay
            c_Index = c_Dates.Count - 1
        End Sub

        ''' <summary>
        ''' Moves the cursor by Delta and clamps it to the first or last date. Cur_Date is then
        ''' always read from the list at the clamped index.
        ''' </summary>
        Public Sub GetNextDay(ByVal Delta As Integer)
            If c_Dates.Count = 0 Then
                Log("No Data for Display in Data Base")
                Exit Sub
            End If
            c_Index += Delta
            If c_Index < 0 Or c_Index > c_Dates.Count - 1 Then
                If Delta = 1 Then
                    Cur_Date = HighDay
                    c_Index = c_Dates.Count - 1
                End If
                If Delta = -1 Then
                    Cur_Date = LowDay
                    c_Index = 0
                End If
            End If
            Cur_Date = CDate(c_Dates.Item(c_Index))
        End Sub

    End Class

End Class
