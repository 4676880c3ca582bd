Option Compare Text
''' <summary>
''' The sites: each folder under AppPath that holds a config.ini is a site (clsSite) with its own
''' read thread, log and database. Shared with 001, which links this file; Partial, so that a part
''' adds the members only it calls. The program's instance (modData.Sites) is the lock that the
''' sites take around their status rows.
''' </summary>
Partial Public Class clsSites
    Private c_Sites As New List(Of clsSite)
    Private c_SiteStatus As clsSiteStatus

    ''' <summary>
    ''' The Site Status grid, made on first use: modData creates Sites before Tabs and DataTables
    ''' exist, and the grid needs both.
    ''' </summary>
    Public ReadOnly Property SiteStatus As clsSiteStatus
        Get
            If c_SiteStatus Is Nothing Then c_SiteStatus = New clsSiteStatus
            Return c_SiteStatus
        End Get
    End Property

    ''' <summary>
    ''' Called each second with the seconds since start: the sites list is read at the first
    ''' tick, Automatic mode starts every site at the fifth, and each site gets the tick.
    ''' </summary>
    Public Sub Timer(ByVal Count As Long)
        If Count = 1 Then RefreshSites(False)
        If Count = 5 And MasterMode = ProgramMode.Automatic Then AutomaticallyProcessAllFilesAllSites()
        For Each Site As clsSite In AllSites()
            Site.Timer(Count)
        Next
    End Sub

    Private Function AllSites() As clsSite()
        SyncLock c_Sites
            Return c_Sites.ToArray
        End SyncLock
    End Function

    Public Function GetSite(ByVal Name As String) As clsSite
        For Each Site As clsSite In AllSites()
            If Site.SiteName = Name Then Return Site
        Next
        Return Nothing
    End Function

    Public Function GetSitesNames() As String()
        Dim Names As New List(Of String)
        For Each Site As clsSite In AllSites()
            Names.Add(Site.SiteName)
        Next
        Return Names.ToArray
    End Function

    ''' <summary>
    ''' Adds a site for each new folder with a config.ini (starting it when StartNew is set) and
    ''' closes the stopped sites whose config.ini is gone.
    ''' </summary>
    Public Sub RefreshSites(ByVal StartNew As Boolean)
        If Not IO.Directory.Exists(AppPath) Then Return
        For Each Dir As String In IO.Directory.GetDirectories(AppPath)
            Dim Name As String = IO.Path.GetFileName(Dir)
            If Not IO.File.Exists(Dir & DirSep & "config.ini") OrElse GetSite(Name) IsNot Nothing Then Continue For
            Dim Site As New clsSite(Name, Dir & DirSep, RAMOption)
            SyncLock c_Sites
                c_Sites.Add(Site)
            End SyncLock
            If StartNew Then Site.StartSite()
        Next
        For Each Site As clsSite In AllSites()
            If Site.Started OrElse IO.File.Exists(Site.SiteDirectory & "config.ini") Then Continue For
            Site.Close()
            SyncLock c_Sites
                c_Sites.Remove(Site)
            End SyncLock
        Next
    End Sub

    ''' <summary>
    ''' A dialog with a box for each site; the answer maps each site name (in lower case) to "True"
    ''' or "False". Cancel leaves every box as it was first shown, unchecked.
    ''' </summary>
    Public Function SelectSites(ByVal Title As String) As Dictionary(Of String, String)
        RefreshSites(False)
        Dim Control As New List(Of String)
        For Each Name As String In GetSitesNames()
            modMono.SaveSetting(AppName, "SelectSites", "Default-" & Name, "False")
            Control.Add("Check," & Name & ",," & Name)
        Next
        If Control.Count = 0 Then
            MsgBox("There are no sites (folders with a config.ini) in " & AppPath, MsgBoxStyle.Information, Title)
            Return New Dictionary(Of String, String)
        End If
        Dim Dialog As New clsOptions(Join(Control.ToArray, "|"), Title, "SelectSites", True, True)
        Return Dialog.OptionstoHT("False")
    End Function

    ''' <summary>
    ''' Drops and creates the site's database (its InitDB stops the site first), then starts the
    ''' site again if it was running.
    ''' </summary>
    Public Sub InitDBandStopSite(ByVal SiteName As String, ByVal d As DateTime)
        Dim Site As clsSite = GetSite(SiteName)
        If Site Is Nothing Then
            Log("Error -- No site " & SiteName & " to drop and create the database for")
            Return
        End If
        Dim WasStarted As Boolean = Site.Started
        Log("Drop and Create the Data Base for site " & Site.SiteName)
        If Site.InitDB(d) And WasStarted Then Site.StartSite()
    End Sub

    Public Sub AutomaticallyProcessAllFilesAllSites()
        RefreshSites(False)
        For Each Site As clsSite In AllSites()
            If Site.Started Then Continue For
            Log("Start automatic processing for site " & Site.SiteName)
            Site.StartSite()
        Next
    End Sub

    Public Sub StopAllSites()
        For Each Site As clsSite In AllSites()
            Log("Stop site " & Site.SiteName)
            Site.StopSite()
        Next
    End Sub

    ''' <summary>
    ''' Each site does its daily cleanup on its next pass.
    ''' </summary>
    Public Sub ForceDailyCleanup()
        For Each Site As clsSite In AllSites()
            Site.ForceCleanUP = True
        Next
        Log("Daily cleanup requested for " & AllSites.Length & " sites")
    End Sub

    Public Function AnySiteCleaning() As Boolean
        For Each Site As clsSite In AllSites()
            If Site.Cleaning Then Return True
        Next
        Return False
    End Function

End Class
