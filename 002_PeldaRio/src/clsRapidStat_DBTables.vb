' Keeps a grid of row counts with one row per known database table and one column per site and
' device. Update stores the site and calls UpdateThread directly. UpdateThread opens the database
' of each non-WebC device, counts the rows of each known table that the database has, and writes
' the counts into the DataTable returned by DT.
Option Compare Text
Option Explicit On
Imports System.Threading
Imports System.Windows.Forms
Friend Class clsRapidStat_DBTables

  Dim c_dgv As DataGridView
  Dim c_Inst As clsRapidStat_IXLARIA.Site
  Dim c_Control As String
  Dim c_Thread As Thread

  Dim c_dt As DataTable
  Sub New(ByVal Control As String, tabc As TabControl)

    ' Every column spec containing "S,,4" is switched to "I,,4" before the table and grid are
    ' built.
    c_Control = Control.Replace("S,,4", "I,,4")

    c_dt = DataTables.InitDT("Tables", c_Control)
    DataTables.InitDGV("Tables", c_Control, Tabs.SetupTab(RapidStatTables.DB_Table.ToString), c_dt, dbTable.RapidStat_DB, "", "Asc")

  End Sub

  Sub Update(ByVal Inst As clsRapidStat_IXLARIA.Site)

    c_Inst = Inst

    UpdateThread()

    c_Thread = New Thread(AddressOf UpdateThread)


  End Sub

  Sub UpdateThread()

    Dim Tbls As List(Of String)
    Dim Db As DataBase = Nothing

    For Each dev As DevType In DeviceList

      Select Case dev
        Case DevType.WebC
        Case Else
          Try

            Db = GetDB("RapidStat", c_Inst.OptionsHT)
            ' A failed open, an empty table list or a negative count leaves the whole method, so
            ' the remaining devices are not read.
            If Not Db.OpenDB(c_Inst.OptionsHT, False, dev, Now.Date) Then Exit Sub
            c_Inst.DB_OK = True

            Tbls = Db.GetTables
            If Tbls.Count <= 0 Then
              Log("No Tables in Data Base for " & c_Inst.Name) : Db.Close() : Exit Sub
            End If

            Dim l As Integer
            For l = 0 To Tbls.Count - 1
              ' Lower-cased so that the check below matches names from GetDBTable in any case.
              Tbls(l) = Tbls(l).ToLower
            Next

            Dim Ct As Integer
            For Each N As String In DataTables.GetDBTable

              If Not Tbls.Contains(N.ToLower) Then Continue For
              Ct = Db.Count(N)
              If Ct < 0 Then Db.Close() : Exit Sub

              ' The row key is the table name, and the column is "<site>_<device>", matching the
              ' database columns built by the caller.
              SyncLock Db : UpDateDT(c_dt, N, c_Inst.Name & "_" & dev.ToString, Ct)
              End SyncLock

            Next

            Db.Close()

          Catch ex As Exception
            Log("clsRapidStat_DBTables.Update", ex, "Name=" & c_Inst.Name)
            If Not Db Is Nothing Then Db.Close()
          End Try

      End Select

    Next

  End Sub

  Function DT() As DataTable

    Return c_dt

  End Function

End Class
