' Collects trace ID, call ID and device mappings as rows in a private DataTable set up through
' DataTables.InitDT. The constructor hands the batch a callback that copies those rows into a
' table the batch supplies, and Add appends one row per mapping. DataBaseDef gives the column
' layout and keys for the same table name.
Imports System.Data.Odbc
Imports System.Windows.Forms


Public Class clsTIDCallid
    Implements StandardTasks

    Private c_DT_TraceIDCallidMapping As DataTable
    Private b_start As String = "Start-"
    Private c_batch As clsBatch

    Public Sub New(ByVal Batch As clsBatch)
        c_batch = Batch
        c_DT_TraceIDCallidMapping = DataTables.InitDT(dbTable.TraceIDCallidMapping)
        c_batch.AddBatchData(dbTable.TraceIDCallidMapping, AddressOf todtTraceIDCallIDMapping, "", True, False, True, True, "Code|Start|Asc")
    End Sub

    Public Shared Function DataBaseDef(ByVal Type As modData.dbTable) As Boolean
        ' Only TraceIDCallidMapping is handled; any other type falls through, and the function
        ' returns its default False.
        Select Case Type
            Case dbTable.TraceIDCallidMapping
                Return DataTables.Add(dbTable.TraceIDCallidMapping.ToString(), "Index,A|Code,LR|Start,D|Traceid,S,48|Callid,S,48|Device" _
                                          + ",S,24", "Index|Code", "Start", Agging.Normal, True)
        End Select
    End Function

    Public Sub Clear() Implements StandardTasks.Clear
    End Sub

    Public Sub Close() Implements StandardTasks.Close
    End Sub

    Public Sub ReadFilesComplete() Implements StandardTasks.ReadFilesComplete
    End Sub

    Public Function Name() As String Implements StandardTasks.Name
        Return "TraceIDCallidMapping"
    End Function

    Enum TraceIDCallidMapping
        IDX
        Code
        Start
        TraceID
        Callid
        device
    End Enum

    Public Sub Add(ByVal NumSec As Integer, ByVal USec As Integer, ByVal TraceID As String, ByVal CallID As String, ByVal device As String)
        ' The code is hashed before the "Start-" prefix is removed, so "Start-X" and "X" with the
        ' same call and device get different codes.
        Dim Code As Integer = (TraceID + CallID + device).GetHashCode()
        If TraceID.StartsWith(b_start) Then
            TraceID = TraceID.Substring(b_start.Length)
        End If

        ' The Index column gets 0 here, and Start comes from NumSec alone.
        c_DT_TraceIDCallidMapping.Rows.Add(0, Code, ToDate(NumSec), TraceID, CallID, device)
    End Sub

    Friend Sub todtTraceIDCallIDMapping(ByVal dt As DataTable)
        For Each R As DataRow In c_DT_TraceIDCallidMapping.Rows
            dt.ImportRow(R)
        Next
    End Sub

End Class
