' Collects a status snapshot of every configured site into four grid tabs and CSV files. Start
' refuses to run while a previous call is active, reloads the site list and builds one Site record
' per site from its config.ini. It then derives column specs from the site names, creates any
' missing view and calls Update. Update fills the views site by site and writes each table, plus
' the "Site Status" grid, to CSV under AppPath. Clear removes the tabs and drops the views so that
' the next Start builds them again with the current sites.
Option Compare Text
Imports System.Threading
Imports System.Collections.Generic
Imports System.Windows.Forms

Public Class clsRapidStat_IXLARIA

  Private P_Status As clsRapidStat_Status
  Private P_DBTables As clsRapidStat_DBTables
  Private P_Options As clsRapidStat_Options
  Private P_ProgStatus As clsRapidStat_ProgStatus

  Private c_Sites As New List(Of Site)
  Private c_Control As String
  Private c_dbControl As String
  Private c_Active As Boolean = False
  Private c_Directory As String
  Private c_DoDataBase As Boolean
  Private c_Tabc As TabControl

  Sub New(ByVal Tabc As TabControl)
    c_Tabc = Tabc
  End Sub

  Sub Start(ByVal DODataBase As Boolean)
    ' c_Active is reset in the Finally block, so an exception during a run does not block later
    ' starts.
    If c_Active Then
      Log("Can not start Rapid Stat because a previous instance is running")
      Exit Sub
    End If

    c_DoDataBase = DODataBase
    c_Active = True
    Try
    Log("Start Rapid Stat Function DoDataBase=" & c_DoDataBase.ToString())

    c_Sites.Clear()

    Sites.RefreshSites(False)

    For Each S As String In Sites.GetSitesNames
      AddInstance(Sites.GetSite(S))
    Next

    ' Column specs are comma-separated and joined by "|". The status spec gets one column per
    ' site, and the database spec one per site and non-WebC device.
    c_Control = "Name,S,,30|"
    c_dbControl = c_Control

    For Each Site As Site In c_Sites
      If Site.Name.Equals("") Then
        Continue For
      End If

      c_Control += Site.Name & ",S,,40|"
      For Each dev As DevType In DeviceList
        Select Case dev
          Case DevType.WebC
          Case Else
            c_dbControl += Site.Name & "_" & dev.ToString & ",S,,40|"
        End Select
      Next
    Next

    ' Only c_Control goes through RemoveLast; c_dbControl is passed on as built.
    c_Control = RemoveLast(c_Control)

    ' Views are built only when missing, so their columns keep the sites of the first Start after
    ' construction or after Clear.
    If P_Status Is Nothing Then P_Status = New clsRapidStat_Status(c_Control, c_Tabc)
    If P_DBTables Is Nothing Then P_DBTables = New clsRapidStat_DBTables(c_dbControl.Replace(",40,S", ",40,I"), c_Tabc)
    If P_Options Is Nothing Then P_Options = New clsRapidStat_Options(c_Control, c_Tabc)
    If P_ProgStatus Is Nothing Then P_ProgStatus = New clsRapidStat_ProgStatus(c_Control, c_Tabc)

    Update(c_DoDataBase)

    Log("Rapid Stat Complete")
    Finally
    c_Active = False
    End Try

  End Sub
  Sub Clear()
    modData.Tabs.DeleteTab(RapidStatTables.Status.ToString)
    modData.Tabs.DeleteTab(RapidStatTables.DB_Table.ToString)
    modData.Tabs.DeleteTab(RapidStatTables.Program_Status.ToString)
    modData.Tabs.DeleteTab(RapidStatTables.Options.ToString)

    P_Status = Nothing
    P_DBTables = Nothing
    P_Options = Nothing
    P_ProgStatus = Nothing

  End Sub

  Public Class Site
    Friend Name As String = ""
    Friend DB_OK As Boolean = False
    Friend LogFile As String = ""
    Friend OptionFile As String = ""
    Friend OptionsHT As clsBatchOptions

  End Class

  Sub AddInstance(ByVal Site As clsSite)

    Dim NS As New Site
    Dim OptionFile As String

    ' SiteDirectory is concatenated directly, so it must already end with a directory separator.
    OptionFile = Site.SiteDirectory & "config.ini"

    If System.IO.File.Exists(OptionFile) Then

      NS.OptionFile = OptionFile

      ' Each "|"-separated entry gives a control kind, an option key, a label and, for some
      ' entries, choices or a default value.
      Dim bo As New clsBatchOptions("Combo,Profile,Site,Default|Space,,|Text,IP,IP Address DB|Text,UserName,User Name|Text,Password,Password|Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|TextBrowse,DataDir,Master Data Dir|TextBrowse,OSUCDirectory,UC Data Dir|TextBrowse,HMSDirectory,Media Server Dir|TextBrowse,XPRDirectory,Xpressions Dir|Text,SIPRegExp,SIP Log SIP Msgs Matching|Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|Text,DBConfigPath,Database Dir|Number,DaysinRear,Days in Rear,10|Number,FilesEachCycle,Files Each Cycle,200|Number,CleanDaysinRear,Clean Days in Rear,10|Number,MinNumberofFiles,Min Number of Files,1|Check,MakeCapandEventFiles,,Make CAP and Event File|Check,AgeRTTFiles,,Age RTT Files|Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|Check,Opt_Save_Info_Messages,,Save Info Messages,1|Check,Opt_Save_Options,,Save Options Messages,1|Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|Number,DBPartition,DB Partition Type,0|Number,VacuumDataBase,Vacuum Database,0|Number,LegacyMode,Legacy Mode,0|Number,RAMDriveUsage,Use RAM Drive,0|Number,Opt_DevTest,Options - Testing,0")
      bo.InitOptions(OptionFile, False, True, Site.c_isRAMDrive)
      NS.OptionsHT = bo

      ' Sites without a config.ini or without a dbname are all named "Unknown", and Update skips
      ' them.
      If Not NS.OptionsHT.Opt("dbname").Equals("") Then
        NS.Name = NS.OptionsHT.Opt("dbname").Replace(",", "_")
      Else
        NS.Name = "Unknown"
      End If
    Else
      NS.Name = "Unknown"
    End If

    lg.LogDebug("DBG Add Instance site=" & Site.SiteName & " file=" & OptionFile & " name=" & NS.Name)

    Dim LogFile As String

    LogFile = Site.Logger.FileName

    ' When the logger's file does not exist, LogFile stays empty.
    If System.IO.File.Exists(LogFile) Then
      NS.LogFile = LogFile
    End If

    c_Sites.Add(NS)

  End Sub

  Sub Timer()

  End Sub

  Sub LogColorization()

  End Sub

  Sub Update(ByVal DoDataBase As Boolean)

    ' Program status is filled once per run, not once per site.
    P_ProgStatus.Update()

    For Each Site As Site In c_Sites
      If Site.Name = "Unknown" Then Continue For
      P_Status.Update(Site)
      ' The database steps run inside this call, one site after another.
      If DoDataBase Then
        P_Status.UpdateDB(Site)
        P_DBTables.Update(Site)
      End If

      P_Options.Update(Site)

    Next

    DTtoCSV(P_Status.DT, AppPath & "RapidStat_Status_UC_" & AppName & ".csv")
    DTtoCSV(P_DBTables.DT, AppPath & "RapidStat_DBSizes_UC_" & AppName & ".csv")
    DTtoCSV(P_Options.DT, AppPath & "RapidStat_Options_UC_" & AppName & ".csv")
    DTtoCSV(P_ProgStatus.DT, AppPath & "RapidStat_ProgStatus_UC_" & AppName & ".csv")

    ' The "Site Status" tab must already exist and be bound to a DataTable, or this cast fails.
    Dim SiteStatDT As DataTable = CType(Tabs.GetDgv("Site Status").DataSource, DataTable)
    DTtoCSV(SiteStatDT, AppPath & "RapidStat_SiteStatus_UC_" & AppName & ".csv")

  End Sub

  ''' <summary>
  ''' Takes Object, yet the argument must be a Site at run time for P_DBTables.Update to accept it.
  ''' </summary>
  Sub UpdateDBTBL(ByVal Site As Object) 'Needed by Thread Delegate

    P_DBTables.Update(Site)

  End Sub
End Class
