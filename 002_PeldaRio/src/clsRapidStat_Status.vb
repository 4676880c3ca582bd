' Fills the Status tab with one row per site and one column per RowType value. Update writes the
' log-derived and program-status columns under the site name, using clsLogAnalysis on the site's
' log file and a site or process lookup. UpdateDB writes the database columns under
' "<site>_<device>" row keys, so database results sit in rows separate from the log results.
' ProcessRunning and ProcessRunningAll report whether a process with a given name exists.
Option Compare Text
Option Explicit On
Imports System.Windows.Forms

Friend Class clsRapidStat_Status

  Friend Enum RowType
    Program_Status
    DB_Status
    DB_Name
    Log_Time_Low
    Log_Time_High
    Log_Last_Line
    Exceptions
    Errors
    DB_Date_Low
    DB_Date_High
  End Enum

  Dim c_dgv As DataGridView
  Dim c_dt As New DataTable

  Sub New(ByVal Control As String, ByVal tabc As TabControl)


    ' The incoming spec is discarded. The columns are always "Instance" followed by each RowType
    ' in declaration order.
    Control = "Instance,S,,30|"

    Dim rt As RowType
    For Each rt In [Enum].GetValues(GetType(RowType))
      Control += rt.ToString & ",S,,40|"
    Next

    Control = RemoveLast(Control)

    c_dt = DataTables.InitDT("Status", Control)
    DataTables.InitDGV("Status", Control, Tabs.SetupTab(RapidStatTables.Status.ToString), c_dt, dbTable.RapidStat_Status, "", "Asc")

  End Sub

  Function DT() As DataTable

    Return c_dt

  End Function


  Sub UpdateDB(ByVal Inst As clsRapidStat_IXLARIA.Site)

    Dim r As RowType
    Dim val As String = ""

    Dim Db As DataBase = Nothing

    For Each dev As DevType In DeviceList

      Select Case dev
        Case DevType.WebC
        Case Else

          Try
            Dim DBOK As Boolean = False

            Dim OpenDB_SS As Boolean

            Db = GetDB("RapidStat_Status", Inst.OptionsHT)
            OpenDB_SS = Db.OpenDB(Inst.OptionsHT, False, dev, Now.Date)
            ' The loop below still runs when the open fails, so the row shows "Bad" rather than
            ' nothing.
            If OpenDB_SS Then DBOK = True

            Log("Open DB=" & Db.DBName & IIf(DBOK, " Success", " Failure").ToString)

            ' Only DB_Status, DB_Name and the two date rows are written, and the dates stay blank
            ' when the open failed. The others are skipped through rv.
            For Each r In [Enum].GetValues(GetType(RowType))
              Dim rv As Boolean = True
              val = ""
              Select Case r


                Case RowType.DB_Status
                  If DBOK Then
                    val = "OK"
                  Else
                    val = "Bad"
                  End If

                Case RowType.DB_Name
                  val = Db.DBName

                Case RowType.DB_Date_High
                  If DBOK Then
                    val = Format(GetHighDate(Db), "MM-dd HH:mm:ss")
                  End If

                Case RowType.DB_Date_Low
                  If DBOK Then
                    val = Format(GetLowDate(Db), "MM-dd HH:mm:ss")
                  End If

                Case Else
                  rv = False

              End Select

              If rv Then UpDateDT(c_dt, Inst.Name & "_" & dev.ToString, r.ToString, val)
            Next

            ' Set on every device pass, so DB_OK ends up holding the result of the last device
            ' checked.
            Inst.DB_OK = DBOK

            Db.Close()

          Catch ex As Exception
            ' r names the row reached when the exception was thrown.
            Log("clsRapidStat_Status.UpdateDB", ex, " row=" & r.ToString)
            If Not Db Is Nothing Then Db.Close()
          End Try

      End Select

    Next


  End Sub

  Sub Update(ByVal Inst As clsRapidStat_IXLARIA.Site)

    Dim r As RowType
    Dim val As String = ""

    For Each dev As DevType In DeviceList

      Select Case dev
        Case DevType.WebC
        Case Else
          Try
            Dim LA As New clsLogAnalysis(Inst.LogFile)

            ' Every non-WebC device writes to the same row keyed by the site name, so later passes
            ' overwrite earlier ones. Row types not handled below are written as blank.
            For Each r In [Enum].GetValues(GetType(RowType))
              val = ""
              Select Case r
                Case RowType.Program_Status
                  ' With no configured site by this name, status falls back to whether a process
                  ' named "IXLARIA-<name>" is running.
                  Dim S As clsSite = Sites.GetSite(Inst.Name)
                  If Not S Is Nothing Then
                    val = S.StatusLine("Status").ToString
                  Else
                    val = "IXLARIA-" & Inst.Name
                    If ProcessRunning(val) Then
                      val = "Running"
                    Else : val = "Not Running"
                    End If
                  End If
                Case RowType.Errors
                  val = LA.Errors.ToString
                Case RowType.Exceptions
                  val = LA.Exceptions.ToString
                Case RowType.Log_Time_High
                  val = Format(LA.Last_Time, "MM-dd HH:mm:ss")
                Case RowType.Log_Time_Low
                  val = Format(LA.Start_Time, "MM-dd HH:mm:ss")
                Case RowType.Log_Last_Line
                  val = LA.Last_Line
              End Select

              UpDateDT(c_dt, Inst.Name, r.ToString, val)
            Next
          Catch ex As Exception
            Log("clsRapidStat_Status.Update", ex, " row=" & r.ToString & " s=" & val)
          End Try
      End Select

    Next

  End Sub

  ''' <summary>
  ''' Option Compare Text makes this name comparison case-insensitive.
  ''' </summary>
  Function ProcessRunningAll(ByVal Name As String) As Boolean

    Dim PS() As Process = Process.GetProcesses
    Try
      If PS Is Nothing Then Return False
      For Each P As Process In PS
        If P.ProcessName = Name Then Return True
      Next
      Return False
    Catch ex As Exception
      Log("ProcessRunning", ex, "")
      Return False
    End Try

  End Function
  Function ProcessRunning(ByVal Name As String) As Boolean

    Try
      ' GetProcessesByName returns an empty array when nothing matches, and a non-zero Length
      ' converts to True below.
      Dim PS() As Process = Process.GetProcessesByName(Name)
      If PS Is Nothing Then Return False
      If PS.Length Then Return True
      Return False
    Catch ex As Exception
      Log("ProcessRunning", ex, "")
      Return False
    End Try

  End Function

End Class
