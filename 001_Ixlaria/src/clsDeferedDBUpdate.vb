' Queues copies of DataTables during an H8K batch and writes them to the database on a background
' thread afterwards. ReadsComplete waits for any earlier write and captures the batch, its options
' and its device. Add queues a copy and empties the caller's table. StartDeferredDBUpDates
' launches UpdateThread, which writes every pending table in one transaction and clears the queue
' only on success. The queue is shared with that thread, so Add refuses new tables while it is
' alive.
Option Compare Text

Public Class clsDeferedDBUpdate

    Public Class DeferredUpdate
        Friend DT As DataTable
        Friend TableName As String
        ''' <summary>
        ''' Set once its table is written, so a later run after a failure skips it.
        ''' </summary>
        Friend Complete As Boolean = False
    End Class
    Private c_Updates As List(Of DeferredUpdate) = New List(Of DeferredUpdate)
    Private c_Batch As clsBatch
    Private c_Options As clsBatch.clsBatchOptions
    Private c_Device As DevType
    Private c_BatchDate As Date = Date.Today
    Private c_Thread As Threading.Thread
    Sub New()
        Nop()

    End Sub
    Public Sub ReadsComplete(Batch As clsBatch)
        If Batch.bt_CurrentDeviceType <> DevType.H8K Then Exit Sub
        WaitUntilComplete()
        c_Batch = Batch
        c_Options = c_Batch.bt_Options
        c_Device = c_Batch.bt_CurrentDeviceType
    End Sub
    Public Function Add(dt As DataTable) As Boolean
        If Not Running64bitMode Then Return False ' Only support this on 64 bit mode or Even when DB is operating in 32 bit build the UI is always 64 bit
        ' c_Batch is set only by a ReadsComplete that passes its device check, so that call must
        ' come first.
        If c_Batch.bt_Mode = ProgramMode.UserMode Then Return False
        Dim t As Threading.Thread = c_Thread
        If t IsNot Nothing AndAlso t.IsAlive Then
            Log("Error -- Deferred Update Running while trying to add new tables name=" & dt.TableName & DumpBatch(c_Batch))
            Return False
        End If
        Dim m As New DeferredUpdate
        ' Queues a copy so the caller's table can be emptied and reused straight away.
        m.DT = dt.Copy
        m.TableName = dt.TableName
        c_Updates.Add(m)
        dt.Rows.Clear()
        Return True
    End Function
    Public Sub StartDeferredDBUpDates(Batch As clsBatch, D As Date)
        c_BatchDate = D
        If Batch.bt_CurrentDeviceType <> DevType.H8K Then Exit Sub
        If c_Updates.Count = 0 Then Exit Sub
        Dim t As Threading.Thread = c_Thread
        If t IsNot Nothing AndAlso t.IsAlive Then
            Log("Error -- Deferred Update Running while trying to start Defered updates" & DumpBatch(c_Batch))
            WaitUntilComplete()
        End If
        c_Thread = New Threading.Thread(AddressOf UpdateThread)
        c_Thread.Start()
    End Sub
    Private Sub WaitUntilComplete()
        Dim Start As Date = Now
        Dim Last As Double = 0
        ' Polls with DoEvents so the UI keeps responding. Warns after 60 seconds, then every
        ' further 30 seconds.
        Dim Expect As Double = 60 'One minute
        Dim t As Threading.Thread = c_Thread
        If t Is Nothing Then Exit Sub
        Try
            While t.IsAlive
                My.Application.DoEvents()
                Last = (Now - Start).TotalSeconds
                If Last > Expect Then
                    Log("Warning -- Deferred DB Updates taking longer than usual")
                    Expect += 30
                End If
            End While
        Catch ex As Exception
            Log("Info -- clsDeferedDBUpdate.WaitUntilComplete.")
            Log(ex.ToString)
        End Try
        If Last > 0 Then Log("Info -- Deferred DB Upate Completed in " & Format(Last, "###0.00") & " seconds")
    End Sub
    Private Sub UpdateThread()

        Dim db As DataBase = GetDB("DeferredUpdate", c_Options, DevType.H8K)
        If Not db.OpenDB(c_Options, c_Device, False, c_BatchDate) Then
            Log("Error -- Unable to OpenDB for Deferred Update" & DumpBatch(c_Batch))
            Exit Sub
        End If
        ' On failure the queue and thread reference are kept, so the next start retries only the
        ' entries not yet marked Complete.
        db.BeginTransaction()
        Dim pt As clsProgramTimer
        Try
            For Each def As DeferredUpdate In c_Updates
                If def.Complete Then Continue For
                pt = New clsProgramTimer("Deferred UPdate of Table " & def.TableName & " with " & def.DT.Rows.Count & " rows")
                db.DTtoDB(def.DT)
                def.Complete = True
                pt.Finished()
            Next
        Catch ex As Exception
            Log("Error -- Deferred Update failed" & DumpBatch(c_Batch))
            Log(ex.ToString)
            Try
                db.EndTransaction()
                db.Close()
            Catch ex2 As Exception
                Log(ex2.ToString)
            End Try
            Exit Sub
        End Try
        db.EndTransaction()
        db.Close()
        c_Updates.Clear()
        c_Thread = Nothing
    End Sub
End Class
