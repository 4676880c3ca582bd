' Keeps a "Site Status" tab in which each site has one row, built from a shared column definition
' that sets up both the table and the grid.
Option Compare Text
Option Explicit On

Imports System.Windows.Forms

Public Class clsSiteStatus

	Private c_dt As DataTable
	Private c_dgv As DataGridView

	Public Sub New()
		' Entries are separated by "|", and each entry holds a column name and a type letter, with
		' optional further numbers.
		Dim ColDef As String = "Site,S,20,-60|Status,S,20,-200|Sec/File,S,20,-55|Last Symphonia File,D|Last WebClient File,D|Last Media Server,D|Last XPR File,D|Last 8K Log,D"
		c_dt = DataTables.InitDT("SiteStatus", ColDef)
		c_dgv = Tabs.SetupTab("Site Status")
		DataTables.InitDGV("Site Status", ColDef, c_dgv, c_dt, dbTable.SiteStatus, "", "Asc")
	End Sub

	Public Sub AddSite(ByVal Site As clsSite)
		' The new row is stored on the site so that later status updates can write to its own row.
		' The remaining columns start empty.
		Site.StatusLine = c_dt.Rows.Add(Site.SiteName, "Waiting")
	End Sub

	Public Sub RemoveSite(Site As String)
		For Each Row As DataRow In c_dt.Rows
			' Under Option Compare Text this match is case-insensitive. Only the first matching
			' row is deleted, and the method returns straight after.
			If Row("Site").ToString = Site Then
				Row.Delete()
				Exit Sub
			End If
		Next
	End Sub

	Public Function Refresh(ByVal Count As Int64) As String
		Return "Test " & Count
	End Function

End Class
