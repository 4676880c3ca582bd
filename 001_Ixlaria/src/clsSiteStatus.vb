' Keeps a Site Status grid tab backed by a DataTable built from one column definition string, and
' each site gets one row that its clsSite holds as StatusLine.
Option Compare Text
Option Explicit On
Option Strict On

Public Class clsSiteStatus
    Private c_dt As DataTable
    Private c_dgv As DataGridView
    Public Sub New()

        Dim DTdef As String = "Site,S,20,-60|Status,S,20,-200|Sec/File,S,20,-55|" & _
            "Last RTT File,D|Last RG File,D|Last Phone File,D|Last OB File,D|" & _
            "Last SBC File,D|Last CDR,D"

        c_dt = modData.DataTables.InitDT("SiteStatus", DTdef)
        c_dgv = modData.Tabs.SetupTab("Site Status")
        modData.DataTables.InitDGV("Site Status", DTdef, c_dgv, c_dt, "", "Asc")
    End Sub
    Public Sub AddSite(ByVal Site As clsSite)
        ' A new row fills only the Site and Status columns, and the others stay empty.
        Site.StatusLine = c_dt.Rows.Add(Site.SiteName, "Waiting")
    End Sub
    Public Sub RemoveSite(ByVal Site As String)
        For Each dr As DataRow In c_dt.Rows
            ' Option Compare Text makes this match case-insensitive, and only the first matching
            ' row is deleted.
            If dr("Site").ToString = Site Then
                dr.Delete()
                Return
            End If
        Next
    End Sub

    Public Function Refresh(ByVal Count As Long) As String
        Return "Test " & Count
    End Function
End Class
