' Extracts pairs of context ids from "Call association:" messages and buffers them in two
' DataTables, one for UCE-to-UCE pairs and one for a UCE context paired with another kind of id.
' AddMSG reads the two values with GetP and adds a row. The constructor registers two callbacks
' with the batch, which copy the buffered rows into a table the batch supplies and queue it for
' the deferred database update. DataBaseDef declares layouts whose column order follows the two
' enums.
Option Compare Text

Public Class clsCTXAssociation
    Implements StandardTasks
    Private c_Perflogger As clsCSVLogger
    Private c_Batch As clsBatch
    Private c_DT_UceUceMapping As DataTable
    Private c_DT_UceCallidMapping As DataTable
    Private b_CallAssoc As Byte() = StrToByte("Call association:")
    Private b_FF As Byte() = StrToByte("FF")

    Public Enum UceUceMapping
        IDX
        Code
        Start
        UceParent
        UceChild
    End Enum
    Public Enum UceCallidMapping
        IDX
        Code
        Start
        UceID
        Callid
        Type
    End Enum

    Public Sub New(ByVal Batch As clsBatch)
        c_Batch = Batch

        c_DT_UceCallidMapping = DataTables.InitDT(dbTable.UceCallidMapping)
        c_DT_UceUceMapping = DataTables.InitDT(dbTable.UceUceMapping)
        c_Batch.AddBatchData(dbTable.UceCallidMapping, AddressOf todtUCECallIDMapping, "", True, False, True, False, "Code|Start|Asc")
        c_Batch.AddBatchData(dbTable.UceUceMapping, AddressOf todtUceUCEMaping, "", True, False, True, False, "Code|Start|Asc")


    End Sub

    ''' <summary>
    ''' Any other table type passes both checks, so the function returns the default False.
    ''' </summary>
    Public Shared Function DataBaseDef(ByVal Type As dbTable) As Boolean
        If Type = dbTable.UceUceMapping Then
            Return DataTables.Add(dbTable.UceUceMapping.ToString, "IDX,A|Code,LR|Start,D|UceParent,S,48|UceChild,S,48", "Idx|Code", "Start", Agging.Normal, True) '48 is not a typo
        End If
        If Type = dbTable.UceCallidMapping Then
            Return DataTables.Add(dbTable.UceCallidMapping.ToString, "IDX,A|Code,LR|Start,D|UceID,S,48|Callid,S,48|type,s,24", "Idx|Code", "Start", Agging.Normal, True) '48 is not a typo
        End If

    End Function

    Friend Sub StartUP(ByVal Batch As clsBatch, ByVal ComputeDT As DataTable)

    End Sub

    Public Sub AddMSG(ByVal ar As Byte(), ByVal Start As Integer, ByVal Length As Integer, ByVal D As Date, ByVal Usec As Integer)
        Dim s1 As String = ""
        Dim ID As Integer
        Dim str2 As String = ""
        Dim url2 As String = ""
        Dim i As Integer
        Try
            If ArMatch(ar, Start, Me.b_CallAssoc) Then
                ' GetP only returns a value that is followed by a space, so a trailing zero byte
                ' becomes a space in the caller's array; without that, the last value would read
                ' as empty and the message would be dropped.
                If ar(Start + Length - 1) = 0 Then ar(Start + Length - 1) = 32
                ' Skips the prefix and its space. The next four characters, trimmed and
                ' upper-cased, give the kind of the first id, e.g. "UCE", "CSTA" or "SIP".
                i = Start + Me.b_CallAssoc.Length + 1
                s1 = BytetoStr(ar, i, 4).Trim.ToUpper
                '            Call association: UCE context=FF00000100000000E181814E4201 <-> CSTA context=3
                '            Call association: CSTA context=00000001 <-> UCE context=FF000101000000000001814E42010000 
                url2 = GetP(ar, i)
                str2 = GetP(ar, i)
                ' A message led by UCE is kept only when both values start with FF and neither
                ' starts with FFF, so the UCE-to-CSTA example above ends here because "3" lacks
                ' FF.
                If s1.Equals("UCE") Then
                    If url2.StartsWith("FFF") Or str2.StartsWith("FFF") Then
                        Exit Sub
                    End If
                    If Not url2.StartsWith("FF") Or Not str2.StartsWith("FF") Then
                        Exit Sub
                    End If
                End If
                If s1.Equals("CSTA") Then
                    If str2.StartsWith("FFF") Then Exit Sub
                End If
                If url2.Equals("") Or str2.Equals("") Then Exit Sub
                ' Code is the string hash of both values joined, so a pair seen again gets the
                ' same Code; IDX is left at 0.
                ID = (url2 & str2).GetHashCode
                If s1.Equals("UCE") Then
                    Me.c_DT_UceUceMapping.Rows.Add(0, ID, D, url2, str2)
                Else
                    ' Every other kind goes here with the order swapped: the second value becomes
                    ' UceID, the first becomes Callid, and the kind text becomes Type.
                    Me.c_DT_UceCallidMapping.Rows.Add(0, ID, D, str2, url2, s1)
                End If
            End If
        Catch ex As Exception
            Log("clsCTXAssocations.addmsg", ex, "MSG=" & BytetoStr(ar, Start, Length) & " start=" & Format(D, "MM-dd HH:mm:ss-ffffff") & " usec=" & Usec)
        End Try

    End Sub

    Public Function GetP(ByVal ar As Byte(), ByRef i As Integer) As String
        Dim j As Integer
        Dim k As Integer

        ' j is the position just past the next '=' at or after i, and k is the next space after
        ' that. If there is no '=' (IndexOf gives -1, so j is 0) or no space, the result is empty
        ' and i is unchanged.
        j = Array.IndexOf(ar, CByte(Asc("="c)), i) + 1
        If j < 1 Then Return ""
        k = Array.IndexOf(ar, CByte(32), j)
        If k < 0 Then Return ""
        '            Call association: UCE context=FF00000100000000E181814E4201 <-> CSTA context=3
        '            Call association: CSTA context=00000001 <-> UCE context=FF000101000000000001814E42010000 
        i = k + 4
        Return BytetoStr(ar, j, k - j)
    End Function
    Public Sub Test()
        Dim RTSPar As Byte()
        Dim i As Integer
        Dim Perf As clsProgramTimer

        Perf = New clsProgramTimer("Test Association")
        RTSPar = StrToByte("Call association: sip id=fa315253362e8aca022941b612d86ad1@172.20.34.227 <-> UCE context=FF00020000000000EA81844E42010000  ")
        ' Times 100001 parses of one sample message, each of which adds a row to the Callid table.
        For i = 0 To 100000
            Me.AddMSG(RTSPar, 0, RTSPar.Length, Now, 0)
        Next
        Perf.Finished()
    End Sub
    ''' <summary>
    ''' Called by the batch: copies every buffered row into the supplied table and queues it on the
    ''' site's deferred database update.
    ''' </summary>
    Friend Sub todtUceUCEMaping(ByVal dt As DataTable)
        Dim dr As DataRow

        For Each dr In c_DT_UceUceMapping.Rows
            dt.ImportRow(dr)
        Next

        c_Batch.bt_Site.DeferredDBUpdate.Add(dt)
    End Sub
    Friend Sub todtUCECallIDMapping(ByVal dt As DataTable)
        Dim dr As DataRow

        For Each dr In c_DT_UceCallidMapping.Rows
            dt.ImportRow(dr)
        Next

        c_Batch.bt_Site.DeferredDBUpdate.Add(dt)
    End Sub


    Private Sub StandardTasks_Close() Implements StandardTasks.Close
        If c_Perflogger IsNot Nothing Then
            c_Perflogger.Close()
        End If
    End Sub

    Private Sub StandardTasks_Clear() Implements StandardTasks.Clear
        Nop()
    End Sub

    Private Sub StandardTasks_ReadFilesComplete() Implements StandardTasks.ReadFilesComplete
        Nop()
    End Sub
    Private Function StandardTasks_Name() As String Implements StandardTasks.Name
        Return "UCE_Callid_Assocation"
    End Function
End Class
