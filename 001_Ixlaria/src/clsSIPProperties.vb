' Collects SIP statistics during a batch and writes them as rows of the SIPProperties table. The
' constructor registers SIPPropertiestoDT with the batch as the writer for that table. The public
' feeder methods pass values to two kinds of collectors while messages are processed. clsUnique
' counts each distinct string and keeps the data given with its first occurrence. clsAvgMinMax
' keeps a sum, a count, a minimum and a maximum. Clear and Close reset every collector.
Option Compare Text
Imports System.Data

Public Class clsSIPProperties
    Implements StandardTasks

    Dim c_PatchLevels As clsUnique = New clsUnique("8K Patch Level")
    Dim c_UserAgents As clsUnique = New clsUnique("End Point Firmware")
    Dim c_Contacts404 As clsUnique = New clsUnique("End Points Not Defined (8K Sent 404)")
    Dim c_Subscribes As clsUnique = New clsUnique("Invalid Subsribes from End Points (8K Send 403)")
    Dim c_RegistrationExpTime As clsUnique = New clsUnique("Registration Expiration Timer")
    Dim c_SentMPS As clsAvgMinMax = New clsAvgMinMax("Sent Messages per Second")
    Dim c_RecvMPS As clsAvgMinMax = New clsAvgMinMax("Recv Messages per Second")
    Dim c_ResponseTimeuSec As clsAvgMinMax = New clsAvgMinMax("Response Time")

    Public Sub New(ByVal Batch As clsBatch)
        ' Registers SIPPropertiestoDT as the callback that fills dbTable.SIPProperties when the
        ' batch writes its data.
        Batch.AddBatchData(dbTable.SIPProperties, New UpdateDataTable(AddressOf SIPPropertiestoDT), "Abnormalities", True, True, False, False, "Idx|Item|Asc")
    End Sub

    Public Sub Clear() Implements StandardTasks.Clear
        c_PatchLevels.Clear()
        c_UserAgents.Clear()
        c_Contacts404.Clear()
        c_RegistrationExpTime.Clear()
        c_SentMPS.Clear()
        c_RecvMPS.Clear()
        c_ResponseTimeuSec.Clear()
        c_Subscribes.Clear()
    End Sub


    Public Sub ReadFilesComplete() Implements StandardTasks.ReadFilesComplete

    End Sub

    Public Sub Close() Implements StandardTasks.Close
        Clear()
    End Sub

    Public Function Name() As String Implements StandardTasks.Name
        Return "SIP Properties"
    End Function

    Public Sub PatchLevel(ByVal Level As String)
        c_PatchLevels.Add(Level)
    End Sub

    Public Sub UserAgent(ByVal S As String)
        c_UserAgents.Add(S)
    End Sub

    Public Sub RegistrationExpTime(ByVal Value As Integer)
        c_RegistrationExpTime.Add(Value.ToString)
    End Sub

    Public Sub Contact404(ByVal dn As String, ByVal Contact As String)
        c_Contacts404.Add(dn, Contact)
    End Sub

    Public Sub Subscribes403(ByVal dn As String, ByVal Contact As String)
        c_Subscribes.Add(dn, Contact)
    End Sub

    Public Sub SentMPS(ByVal Value As Integer)
        c_SentMPS.Add(Value)
    End Sub

    Public Sub RecvMPS(ByVal Value As Integer)
        c_RecvMPS.Add(Value)
    End Sub

    Public Sub ResponseTime(ByVal uSec As Integer)
        c_ResponseTimeuSec.Add(uSec)
    End Sub

    Private Sub SIPPropertiestoDT(ByVal dt As DataTable)
        ' In each format, {0} is the counted item and {1} the data stored with its first
        ' occurrence. The result is a filter expression placed in the last column of each row.
        c_UserAgents.AddtoDataTable(dt, "(sip.Method == ""REGISTER"") && (sip.User-Agent == ""{0}"")")
        c_Contacts404.AddtoDataTable(dt, "sip.Contact == ""{1}""")
        c_Subscribes.AddtoDataTable(dt, "{1}")
        c_PatchLevels.AddtoDataTable(dt, "")
        c_RegistrationExpTime.AddtoDataTable(dt, "(sip.Method == ""REGISTER"") && (sip.Contact contains ""expires={0}"")")
        c_SentMPS.toDataTable(dt, "")
        c_RecvMPS.toDataTable(dt, "")
        c_ResponseTimeuSec.toDataTable(dt, "")
    End Sub

    Private Sub AddAMM(ByVal s As String, ByVal AMM As clsAvgMinMax, ByVal dt As DataTable)
        If AMM.Valid Then
            dt.Rows.Add(s, AMM.ToString)
        End If
    End Sub

    Public Class clsAvgMinMax
        ''' <summary>
        ''' Long, so adding many Integer values does not overflow the sum.
        ''' </summary>
        Dim c_Sum As Long
        Dim c_Cnt As Integer
        Dim c_Max As Integer
        Dim c_Min As Integer
        Dim c_Name As String

        Public Sub New(ByVal Name As String)
            c_Name = Name
            Clear()
        End Sub

        Public Sub Add(ByVal Value As Integer)
            c_Sum += Value
            c_Cnt += 1
            c_Max = Ixlaria.Max(Value, c_Max)
            c_Min = Ixlaria.Min(Value, c_Min)
        End Sub

        Public Sub Clear()
            c_Sum = 0
            c_Cnt = 0
            c_Max = 0
            ' Starts high so the first Add replaces it. Max starts at 0.
            c_Min = 1000000000
        End Sub

        Public Function Valid() As Boolean
            ' True only when the sum is positive, so a collector fed only zeros writes no row.
            If c_Sum > 0 Then
                Return True
            End If
            Return False
        End Function

        Public Sub toDataTable(ByVal dt As DataTable, ByVal Format As String)
            Dim s As String
            If Not Valid() Then
                Exit Sub
            End If
            If Format.Equals("") Then
                Format = "Max={1} Min={2}"
            End If
            ' {0} is the average, {1} the maximum and {2} the minimum. After adding 5 and 15, the
            ' default format gives "Max=15 Min=5" and the Avg column shows "Avg=10".
            s = String.Format(Format, c_Sum / c_Cnt, c_Max, c_Min)
            ' / returns a Double, so a sum of 7 over 3 values shows "Avg=2.33".
            dt.Rows.Add(0, c_Name, String.Format("Avg={0:#.##}", c_Sum / c_Cnt), c_Cnt, s)
        End Sub
    End Class

    Public Class clsUnique
        ''' <summary>
        ''' Parallel lists that share one index per key: the key, its count and the data from its
        ''' first Add.
        ''' </summary>
        Dim c_itm As List(Of String) = New List(Of String)
        Dim c_cnt As List(Of Integer) = New List(Of Integer)
        Dim c_data As List(Of String) = New List(Of String)
        Dim c_name As String

        Public Sub New(ByVal Name As String)
            c_name = Name
            Clear()
        End Sub

        Public Sub Clear()
            c_itm.Clear()
            c_cnt.Clear()
            c_data.Clear()
        End Sub

        Public Sub Add(ByVal Key As String)
            ' List.IndexOf uses string equality, so keys differing only in case are counted apart.
            Dim l As Integer = c_itm.IndexOf(Key)
            If l < 0 Then
                c_itm.Add(Key)
                c_data.Add("")
                c_cnt.Add(1)
            Else
                c_cnt(l) += 1
            End If
        End Sub

        Public Sub Add(ByVal Key As String, ByVal Data As String)
            Dim l As Integer = c_itm.IndexOf(Key)
            Try
                If l < 0 Then
                    c_itm.Add(Key)
                    c_data.Add(Data)
                    c_cnt.Add(1)
                Else
                    ' A repeated key only raises its count. Data passed on later calls is dropped.
                    c_cnt(l) += 1
                End If
            Catch ex As Exception
                Log("clsSIPProperties.add", ex, "Unable to add key=" & Key & " data=" & Data)
            End Try
        End Sub

        Public Function Counts(ByVal Key As String) As Integer
            Dim l As Integer = c_itm.IndexOf(Key)
            If l < 0 Then
                Return 0
            Else
                Return c_cnt(l)
            End If
        End Function

        Public Function Count() As Integer
            If c_itm.Count <> c_cnt.Count Then
                ' -1 signals that the parallel lists are out of step.
                Return -1
            Else
                Return c_itm.Count
            End If
        End Function

        Public Sub AddtoDataTable(ByVal Dt As DataTable, ByVal Format As String)
            Dim i As Integer
            For i = 0 To c_itm.Count - 1
                ' One row per distinct key, in the order first added, with the key's count and the
                ' formatted filter.
                Dt.Rows.Add(0, c_name, c_itm(i), c_cnt(i), String.Format(Format, c_itm(i), c_data(i)))
            Next
        End Sub
    End Class

End Class
