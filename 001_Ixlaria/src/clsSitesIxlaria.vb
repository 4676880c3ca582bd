Option Compare Text
''' <summary>
''' The rest of clsSites (002's file is linked): the members that only this part's window calls.
''' Files opened by hand are run by the site named Manual (the folder AppPath\Manual with its
''' config.ini), which the sites' own code already treats apart.
''' </summary>
Partial Public Class clsSites
    ''' <summary>
    ''' The site whose row was last clicked in the Site Status grid.
    ''' </summary>
    Public SelectedSite As String = ""
    ''' <summary>
    ''' The batch of the files last opened by hand: its files give the grids' file numbers their
    ''' names.
    ''' </summary>
    Public ManuallyStartedBatch As clsBatch

    ''' <summary>
    ''' Waits, keeping the window alive, until no site runs a batch any more.
    ''' </summary>
    Public Sub WaitforAllComplete()
        Dim Start As DateTime = Now
        Do
            Dim Running As New List(Of String)
            For Each Site As clsSite In AllSites()
                If Site.RunningBatch Then Running.Add(Site.SiteName)
            Next
            If Running.Count = 0 Then Exit Do
            If (Now - Start).TotalSeconds >= 10 Then
                Log("Waiting for sites to complete: " & Join(Running.ToArray, ","))
                Start = Now
            End If
            Delay(0.25)
        Loop
    End Sub

    Public Sub Close()
        For Each Site As clsSite In AllSites()
            Site.Close()
        Next
        SyncLock c_Sites
            c_Sites.Clear()
        End SyncLock
    End Sub

    Public Sub Eraselogs()
        For Each Site As clsSite In AllSites()
            If Site.Logger IsNot Nothing Then Site.Logger.EraseLog()
        Next
    End Sub

    ''' <summary>
    ''' Runs the files as one batch of the Manual site (RTT files as the H8K's traces, captures as
    ''' an RG's), showing its tables in the grids and writing them to that site's database, and
    ''' the CSVs and the batch's capture into AppPath, where View > Last Generated CAP File looks.
    ''' </summary>
    Public Sub ManuallyProcessFiles(ByVal Files() As String, ByVal FileType As FileType)
        RefreshSites(False)
        Dim Site As clsSite = GetSite("Manual")
        If Site Is Nothing OrElse Site.SiteMGCPData Is Nothing Then
            MsgBox("Files opened by hand are processed by the site Manual: make the folder " & AppPath & "Manual with its config.ini", MsgBoxStyle.Exclamation, "No Manual site")
            Return
        End If
        If Site.Started Then
            Log("Error -- Site Manual is still processing; stop it before opening files")
            Return
        End If
        Dim Options As New clsBatch.clsBatchOptions(Site_Options)
        Options.InitOptions(Site.SiteDirectory & "config.ini", False, False)
        Dim Batch As New clsBatch(Options, AppPath)
        With Batch
            .bt_Mode = ProgramMode.UserMode
            .bt_Site = Site
            .bt_Name = Site.SiteName
            .bt_FileType = FileType
            .bt_CallAssociationCallIDs = New clsIntList
            .bt_CurrentDeviceType = DevType.RG
            If FileType = FileType.RTT Then .bt_CurrentDeviceType = DevType.H8K
            .bt_Opt_Make_Cap_Event_Files = Options.BoolOpt("MakeCapandEventFiles", False)
        End With
        Site.Registers.StartUP(Batch)
        ManuallyStartedBatch = Batch
        Dim D As DateTime = GetTimefromFN(Files(0))
        If D = NullDate Then D = Now
        Log("Manually process " & Files.Length & " " & FileType.ToString & " files")
        Dim NumFiles As Integer = 0
        Dim Events As Integer = Batch.RunBatch(Files, True, True, True, GetDay(D), NumFiles)
        UpdateMainStatus("Manually processed " & Files.Length & " files with " & Events & " events", True)
    End Sub

    ''' <summary>
    ''' Deletes the data older than each chosen site's CleanDaysinRear, or today's data.
    ''' </summary>
    Public Sub DeleteOldData(ByVal Today As Boolean)
        Dim Title As String = "Delete Old Data"
        If Today Then Title = "Delete Today's Data"
        Dim Selected As Dictionary(Of String, String) = SelectSites(Title)
        For Each Name As String In Selected.Keys
            If Selected(Name) <> "True" Then Continue For
            Dim Site As clsSite = GetSite(Name)
            If Site Is Nothing Then Continue For
            Log(Title & " for site " & Site.SiteName)
            Site.CleanOldData(Today, False)
        Next
    End Sub

    ''' <summary>
    ''' The options dialog for the selected site's config.ini, shown on the file's values (its
    ''' Startup profile, which a dialog made after InitOptions loads); the values changed of the
    ''' options the file holds are written back to it.
    ''' </summary>
    Public Sub ShowOptionsSelectedSite()
        Dim Site As clsSite = GetSite(SelectedSite)
        If Site Is Nothing Then
            MsgBox("Select a site in the Site Status tab first", MsgBoxStyle.Information, "Site Options")
            Return
        End If
        Dim Title As String = "Options for site " & Site.SiteName
        Call New clsOptions(Site_Options, Title, "Site-" & Site.SiteName, False).InitOptions(Site.SiteDirectory & "config.ini", True)
        Dim Dialog As New clsOptions(Site_Options, Title, "Site-" & Site.SiteName, False)
        Dim Before As Dictionary(Of String, String) = Dialog.OptionstoHT("")
        Dialog.ShowDialog()
        Dim After As Dictionary(Of String, String) = Dialog.OptionstoHT("")
        For Each Key As String In After.Keys
            If Key = "profile" OrElse After(Key) = Before(Key) Then Continue For
            SetSiteOption(Site, Key, After(Key))
        Next
    End Sub

    ''' <summary>
    ''' Sets an option that the site's config.ini holds; a value of one space removes it. False
    ''' when the site, its config.ini or the option is missing.
    ''' </summary>
    Public Function EditOptionforSite(ByVal SiteName As String, ByVal OptionName As String, ByVal Value As String) As Boolean
        Dim Site As clsSite = GetSite(SiteName)
        If Site Is Nothing Then Return False
        Return SetSiteOption(Site, OptionName, Value)
    End Function

    Private Function SetSiteOption(ByVal Site As clsSite, ByVal OptionName As String, ByVal Value As String) As Boolean
        Dim fn As String = Site.SiteDirectory & "config.ini"
        If Not IO.File.Exists(fn) Then Return False
        Dim Lines As New List(Of String)(IO.File.ReadAllLines(fn))
        Dim Found As Boolean = False
        For i As Integer = Lines.Count - 1 To 0 Step -1
            Dim kv() As String = Split(Lines(i), "=")
            If kv.Length <> 2 OrElse kv(0).Trim <> OptionName Then Continue For
            Found = True
            If Value = " " Then
                Lines.RemoveAt(i)
            Else
                Lines(i) = kv(0).Trim & "=" & Value.Trim
            End If
        Next
        If Not Found Then Return False
        IO.File.WriteAllLines(fn, Lines.ToArray)
        Log("Site " & Site.SiteName & " option " & OptionName & "=" & Value.Trim)
        Site.RefreshSiteOptions(Site.c_isRAMDrive)
        Return True
    End Function
End Class
