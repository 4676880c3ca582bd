' Registers itself with an RTT reader as a task named "CCM" that picks MGCP messages out of the
' reader's current user data and passes them to clsMGCP. CCMHit is registered as the task's hit
' test and CCMDump as its action. Both read the reader's shared buffer fields (c_ar, c_UserStart,
' c_UserLength and the time fields), so they only mean something while the reader holds a record.
Option Compare Text

Public Class clsCCM
    Private c_RTT As clsRTTReader
    Private c_MGCP As clsMGCP
    Private b_Recv() As Byte = StrToByte("RCVD From MG")
    Private b_Send() As Byte = StrToByte("send To Mg")
    Private b_Len() As Byte = StrToByte("Length ")
    ''' <summary>
    ''' Set when a "send To Mg" marker is seen, so that the next record CCMHit checks is accepted
    ''' without searching.
    ''' </summary>
    Private c_Sent As Boolean = False
    Private c_Batch As clsBatch

    Sub New(ByVal RTT As clsRTTReader, ByVal MGCP As clsMGCP, ByVal Batch As clsBatch)
        c_RTT = RTT
        c_MGCP = MGCP
        c_Batch = Batch
        Dim Tsk As New clsRTTReader.clsTask
        Tsk.TaskName = "CCM"
        Tsk.Hit = AddressOf CCMHit
        Tsk.Task = AddressOf CCMDump
        Tsk.TaskStr = StrToByte("CCM")
        Tsk.Active = True
        c_RTT.c_Tasks.Add(Tsk)
    End Sub

    Public Sub Close()
    End Sub

    Public Function Count() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Returns True for a record holding "RCVD From MG" and for the record right after a "send To
    ''' Mg" marker. The marker record itself returns False, and so does any other record, because
    ''' the function falls through to the Boolean default.
    ''' </summary>
    Public Function CCMHit() As Boolean
        With c_RTT
            Dim Loc As Integer
            If c_Sent Then
                c_Sent = False
                Return True
            End If
            Loc = FindStr(.c_ar, .c_UserStart, .c_UserLength, b_Recv)
            If Loc >= 0 Then Return True
            Loc = FindStr(.c_ar, .c_UserStart, .c_UserLength, b_Send)
            If Loc >= 0 Then
                c_Sent = True
                Return False
            End If

        End With
    End Function
    Public Sub CCMDump()
        Dim Loc As Integer
        Dim MsgLen As Integer
        Try
            With c_RTT
                ' A record starting with "src" is a received message, and its body is the text
                ' after the line that holds "Length ". Any other record is passed whole as a sent
                ' message.
                If BytetoStr(.c_ar, .c_UserStart, 3).Equals("src") Then
                    Loc = FindStr(.c_ar, .c_UserStart, .c_UserLength, b_Len)
                    If Loc < 0 Then
                        Log("Could not find Start String in MGCP Message msg=" & BytetoStr(.c_ar, .c_UserStart, .c_UserLength).Replace(vbCrLf, "|") & DumpBatch(c_Batch))
                        Exit Sub
                    End If
                    ' Searches for the linefeed only in the user data that remains from the
                    ' "Length " match. For example, UserStart 100, UserLength 60 and a match at
                    ' 120 leave 40 bytes to scan.
                    Loc = FindByte(.c_ar, Loc, .c_UserLength - (Loc - .c_UserStart), 10)
                    If Loc < 0 Then
                        Log("Could not find LineFeed in MGCP Message msg=" & BytetoStr(.c_ar, .c_UserStart, .c_UserLength).Replace(vbCrLf, "|") & DumpBatch(c_Batch))
                        Exit Sub
                    End If
                    ' Steps past the linefeed. With the linefeed at 130 the body starts at 131,
                    ' and MsgLen = 60 - 31 = 29, which ends at the last user byte, 159.
                    Loc += 1
                    MsgLen = .c_UserLength - (Loc - .c_UserStart)
                    c_MGCP.Add(.c_ar, Loc, MsgLen, .c_NumSec, .c_uSec, .c_FileNumber, MessageDirection.Recv, False, .c_IP)
                Else
                    c_MGCP.Add(.c_ar, .c_UserStart, .c_UserLength, .c_NumSec, .c_uSec, .c_FileNumber, MessageDirection.Send, False, .c_IP)

                End If
            End With
        Catch ex As Exception
            Log("CCMDump", ex, "")
        End Try
    End Sub

End Class
