' Keeps a table of configuration options with one row per fixed option name. Update fills the
' table per site from that site's options dictionary, writing into the rows the constructor built.
' DT hands the same table to callers.
Option Compare Text

Class clsRapidStat_Options
    Private c_dgv As DataGridView
    Private c_dt As New DataTable

    Public Sub New(ByVal Control As String, ByVal tabc As TabControl)
        '                                   col 3 = width
        Dim Names As String
        Dim Part As String

        c_dt = DataTables.InitDT("Options", Control)
        DataTables.InitDGV("Options", Control, Tabs.SetupTab(RapidStatTables.Options.ToString), c_dt, dbTable.RapidStat_Options, "", "Asc")

        Names = "Server|DBType|IP|DBName|Username|DataDir|DaysinRear|CleanDaysinRear|FilesEachCycle|MinNumberofFiles|MakeCapandEventFiles|AgeRTT|AgeRTTFiles|AuxRGDirectory|AuxPhoneDirectory|OBDirectory"
        For Each Part In Names.Split("|"c)
            c_dt.Rows.Add(Part)
        Next

    End Sub

    Public Sub Update(ByVal Inst As clsRapidStat_IXLARIA.Site)
        Dim K As String

        ' A site without an options dictionary leaves the table as it was.
        If Inst.OptionsHT Is Nothing Then Exit Sub
        For Each K In Inst.OptionsHT.GetDictonary.Keys
            UpDateDT(c_dt, K, Inst.Name, Inst.OptionsHT.Opt(K).Trim)
        Next
    End Sub

    Public Function DT() As DataTable
        Return c_dt
    End Function
End Class
