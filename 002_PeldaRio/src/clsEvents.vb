' Collects the event rows of one batch in an in-memory table and writes them to the database in
' one call. SetupMasterData registers the Events layout, and the constructor builds its table from
' that same entry. AddEvent fills rows, UpdateCount patches one later, PostBatch writes the table,
' and Close empties it for reuse.
Option Compare Text

Public Class clsEvents
    Public Const Evt_FileType As Integer = 3
    Dim c_Batch As clsBatchforLogs
    Dim c_dt As DataTable
    ''' <summary>
    ''' Ten columns in the order AddEvent passes its values, so Count is column 5, the one
    ''' UpdateCount writes.
    ''' </summary>
    Private Shared c_Events_DT_Control As String = "Idx,A|EventDate,M,,25|Usec,I,,5|FileType,S,16,15|Event,S,16,15|Count,I,,10|UserType,S,16,20" & _
                             "|UserData,S,32,25|Information,S,256,50|FileInfo,S,16,5"

    Public Sub New(ByVal Batch As clsBatchforLogs)
        c_Batch = Batch
        c_dt = DataTables.InitDT(dbTable.Events)

    End Sub
    Public Shared Sub SetupMasterData()
        DataTables.Add(TN(dbTable.Events), c_Events_DT_Control, "Idx", "EventDate", Agging.None, True)
        DataTables.AddBatchData(dbTable.Events, Nothing, TN(dbTable.Events), True, True, True, False, "Idx,Usec|EventDate|Asc")
    End Sub
    Sub AddEvent(ByVal d As Date, ByVal [Event] As String, ByVal Count As Integer, ByVal UserType As String, ByVal UserInfo As String, ByVal Information As String, ByVal f As clsFile_UC)
        ' In Automatic mode "SIP" events are dropped and the last column gets the numeric
        ' FileNumber, which GetFileData can turn back into a file; otherwise it gets f.GetInfo.
        If c_Batch.bt_Mode = ProgramMode.Automatic Then
            If [Event] = "SIP" Then Exit Sub
            c_dt.Rows.Add(0, d, d.Millisecond, f.FileSubType, [Event], Count, UserType, UserInfo, Information, f.FileNumber)
        Else
            c_dt.Rows.Add(0, d, d.Millisecond, f.FileSubType, [Event], Count, UserType, UserInfo, Information, f.GetInfo)
        End If

    End Sub
    Public Function GetEvents() As DataTable
        Return c_dt
    End Function
    Public Function GetIdx() As Integer
        Return c_dt.Rows.Count
    End Function
    ''' <summary>
    ''' Idx is a row position, not the Idx column. GetIdx called just before AddEvent returns the
    ''' position the new row will take, e.g. 7 rows gives 7.
    ''' </summary>
    Public Sub UpdateCount(ByVal Idx As Integer, ByVal Count As Integer)
        c_dt.Rows(Idx).Item(5) = Count
    End Sub
    Public Sub Close()
        c_dt.Rows.Clear()
    End Sub
    Public Sub AddSIPEvent(ByVal d As Date, ByVal Device As DevType, ByVal [Event] As EventType, ByVal [Type] As String, ByVal UserInfo As String, ByVal Information As String)

    End Sub
    Public Sub AddCSTAEvent(ByVal d As Date, ByVal Device As DevType, ByVal [Event] As EventType, ByVal [Type] As String, ByVal UserInfo As String, ByVal Information As String)

    End Sub
    Friend Sub PostBatch(ByVal db As DataBase)
        ' The rows stay in c_dt after posting until Close clears them.
        db.DTtoDB(c_dt)
    End Sub
    Public Function GetDT() As DataTable
        Return c_dt
    End Function
End Class
