' Offers to restart tracers automatically after a countdown, using the startup lines from
' frmMain.GetRGStartupSettings. Load lists the entries whose command is RTT_START and closes at
' once when there are none. Otherwise Timer1 ticks every second until the count runs out or the
' user presses OK. Both paths call AutomatticallyStartRGTraces, which sends each stored control
' string to the matching tracer in ActiveRGTracers. SaveCurrentSettings writes each active
' tracer's name, send address and startup command to Options.csv.
Option Compare Text
Option Strict On
Option Explicit On
Public Class frmAutoStart


    Public DispMsgBox As Boolean = False
    Dim c_CountDown As Integer = 10
    Dim c_ActiveTraces As String
    Dim c_label As String

    Private Sub frmAutoStart_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        SaveFormParms(Me)
    End Sub

    Private Sub frmAutoStart_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Timer1.Interval = 1000
        Timer1.Enabled = True
        ' The design text of Label1 is kept as a template, and SetLabel replaces each "cnt" in it
        ' with the current count.
        c_label = Label1.Text
        SetLabel(c_CountDown)
        If GetCurrentSettings() = False Then
            If DispMsgBox = True Then
                MsgBox("No RG's set to startup Automatically")

            End If
            Me.Close()
        End If
        RestoreFormParms(Me)
    End Sub
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        SetLabel(c_CountDown)
        ' The label shows the count before it is decremented. Starting from 10, the traces start
        ' on the eleventh tick, about 11 seconds after load, while 0 is shown.
        If c_CountDown <= 0 Then
            Lg.Log("Will Automatically Start RG Traces")
            Call AutomatticallyStartRGTraces()
            Me.Close()
        End If
        c_CountDown -= 1
    End Sub

    Public Sub SetLabel(ByVal Count As Integer)
        Label1.Text = c_label.Replace("cnt", c_CountDown.ToString)
        ' Refresh repaints at once, so the new count appears without waiting for the message loop.
        Me.Refresh()

    End Sub
    Public Sub SaveCurrentSettings()
        Lg.LogDebug("Save Current Settings")
        Dim x As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)
        ' A header row comes first, then one pipe-separated row for each active tracer.
        x.Add("RGName,IP,Status")
        For Each rt As clsRGTracer In ActiveRGTracers
            x.Add(rt.m_RGName & "|" & rt.m_IPAddressSend & "|" & rt.m_StartUPCommand)
        Next
        Dim ar() As String = x.ToArray
        System.IO.File.WriteAllLines(OptionsPath & "\" & "Options.csv", ar)
    End Sub
    Public Sub AutomatticallyStartRGTraces()
        Try
            Dim rg As clsRGTracer
            Dim ln As String
            Dim VS() As String
            ' The first field is the tracer name and the third is the control string. The string
            ' is sent for every name found among the active tracers, whatever command it holds.
            ' GetRG only logs names it cannot find.
            For Each ln In frmMain.GetRGStartupSettings
                VS = ln.Split(Convert.ToChar("|"))
                rg = GetRG(VS(0))
                If rg IsNot Nothing Then rg.SendRTTTraceCommand(VS(2))
            Next

        Catch ex As Exception
            Lg.Log("RestoreSettings Got Error ", ex)
        End Try
    End Sub

    Public Function GetCurrentSettings() As Boolean
        GetCurrentSettings = False
        Dim VS() As String
        Dim rt As RTTType
        Dim cmd As RTTCmd
        Try
            For Each ln As String In frmMain.GetRGStartupSettings
                VS = ln.Split(Convert.ToChar("|"))

                GetFlags(VS(2), rt, cmd)
                If cmd = RTTCmd.RTT_START Then
                    GetCurrentSettings = True
                    ListBox1.Items.Add(VS(0) & " -> " & rt.ToString)
                End If
            Next
        Catch ex As Exception
            Lg.Log("RestoreSettings Got Error ", ex)
        End Try
    End Function
    Public Function GetRG(ByVal Name As String) As clsRGTracer
        Dim rg As clsRGTracer
        For Each rg In ActiveRGTracers
            ' With Option Compare Text, this match ignores case.
            If rg.m_RGName = Name Then
                Return rg
            End If
        Next rg
        Lg.Log("Unable to find RG=" & Name)
        Return Nothing
    End Function
    Public Sub GetFlags(ByVal Control As String, ByRef Typ As RTTType, ByRef Cmd As RTTCmd)
        ' Control has the form "type~command". Enum.Parse throws on an unknown or absent part.
        ' GetCurrentSettings catches that error, which ends its loop at that line.
        Dim VS() As String = Control.Split(Convert.ToChar("~"))
        Typ = CType([Enum].Parse(GetType(RTTType), VS(0)), RTTType)
        Cmd = CType([Enum].Parse(GetType(RTTCmd), VS(1)), RTTCmd)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Lg.Log("Hit Cancel for Automatic Start")
        Me.Close()
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Lg.Log("Hit OK for will do Automatic Start")
        Call AutomatticallyStartRGTraces()
        Me.Close()
    End Sub
End Class
