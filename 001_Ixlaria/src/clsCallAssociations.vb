' Pairs call legs in a chronologically ordered event list and writes each pair as a row of a
' DataTable. CallAssoiationstoDT links an INVITE-related event to a later event with a different
' ID that carries the same sdpver/sdpsession text, which GetCallAssociation finds. It records
' written IDs in the batch's shared call-ID table so each call is written only once until that
' table is cleared. The two Aux methods keep no such record. The OpenBranch variant matches on an
' INVITE's whole MiscData, and the other pairs a received INVITE or Setup with a later sent event
' of the other kind through FindOtherSide and DNMatch.
Option Compare Text

Imports System.Text.RegularExpressions

Public Class clsCallAssociations
    ''' <summary>
    ''' Day of the previous run; when the newest event falls on a different day, the shared call-ID
    ''' table is cleared and this moves forward.
    ''' </summary>
    Dim c_StartDate As Date = #1/1/1980#
    Dim c_AllEvents As List(Of EventData)
    Dim c_Batch As clsBatch
    Public Sub New(ByVal Batch As clsBatch, ByVal Events As List(Of EventData), ByVal StartDate As Date)

        c_Batch = Batch
        c_AllEvents = Events
        c_StartDate = StartDate

    End Sub

    ' This routine assumes that the chronological order is correct (shouldn't change)
    Public Sub CallAssoiationstoDT(ByVal dt As DataTable)
        Dim tmr As New clsProgramTimer("CallAssociations")
        ' An empty list returns before any clearing or Update of the shared table.
        If c_AllEvents.Count < 1 Then Exit Sub
        Dim B As Date, LastDay As Date
        ' The last event is taken as the newest, which holds only while the list stays in
        ' chronological order.
        B = GetDay(ToDate(c_AllEvents(c_AllEvents.Count - 1).NumSec))
        If c_Batch.bt_CallAssociationCallIDs.Count > 300000 Then
            Log("Debug -- Size of Call Associaton CallID Table " & c_Batch.bt_CallAssociationCallIDs.Count & " will clear it to conserve space")

            c_Batch.bt_CallAssociationCallIDs.Clear()
        End If
        If GetDay(c_StartDate) <> B Then
            Log("Debug -- New day the size of Call Associaton CallID Table is " & c_Batch.bt_CallAssociationCallIDs.Count & " will clear it")
            c_StartDate = B
            c_Batch.bt_CallAssociationCallIDs.Clear()
        End If
        ' Rows get 8 values when a Device column exists and 7 otherwise, so the values must line
        ' up with the table's columns.
        Dim HasDevice As Boolean = dt.Columns.Contains("Device")


        For I As Integer = 0 To c_AllEvents.Count - 1
            ' A failure on one event is logged and the loop goes on with the next event.
            Try

                Dim Ev As EventData = c_AllEvents(I)
                If Ev.CSeq.Contains("INVITE") Then

                    Dim Ver As String
                    If (Ev.MiscData.Contains("sdpver") Or Ev.MiscData.Contains("port")) And (Ev.Type.Equals("INVITE") Or Ev.Type.Equals("200 OK")) Then 'or match port=
                        Dim Start As Integer = I
                        ' The search text always starts with "sdpver=", so it is never empty, even
                        ' for events that only carry port data.
                        Ver = "sdpver=" & GetSubstr(Ev.MiscData, "sdpver=", " ") & " sdpsession=" & GetSubstr(Ev.MiscData, "sdpsession=", " ")
                        Dim Other As Integer = GetCallAssociation(I, Ver)

                        ' 0 means no partner, because GetCallAssociation searches from I+1, so
                        ' index 0 can never be a real match.
                        If Other <> 0 Then
                            Dim ROtherID As String = c_AllEvents(Other).ID
                            ' Membership is tested by String.GetHashCode, so two different IDs
                            ' with equal hash codes count as the same call.
                            Dim IdAlreadyInTable As Boolean = c_Batch.bt_CallAssociationCallIDs.Contains(Ev.ID.GetHashCode)
                            Dim ROtherAlreadyInTable As Boolean = c_Batch.bt_CallAssociationCallIDs.Contains(ROtherID.GetHashCode)
                            ' Recording both IDs means that when the loop later reaches the
                            ' partner event, for example its 200 OK, no reversed duplicate row is
                            ' written.
                            If Not (IdAlreadyInTable Or ROtherAlreadyInTable) Then
                                If HasDevice Then
                                    dt.Rows.Add(0, ToDate(Ev.NumSec), Ev.ID, ROtherID, "AB", TruncateStr(Ev.DN_From, 32), TruncateStr(Ev.DN_To, 32), Ev.DeviceName)
                                Else
                                    dt.Rows.Add(0, ToDate(Ev.NumSec), Ev.ID, ROtherID, "AB", TruncateStr(Ev.DN_From, 32), TruncateStr(Ev.DN_To, 32))
                                End If
                                If Not IdAlreadyInTable Then c_Batch.bt_CallAssociationCallIDs.Add(Ev.ID.GetHashCode)
                                If Not ROtherAlreadyInTable Then c_Batch.bt_CallAssociationCallIDs.Add(ROtherID.GetHashCode)
                            End If
                        ElseIf Not c_Batch.bt_CallAssociationCallIDs.Contains(Ev.ID.GetHashCode) Then
                            If HasDevice Then
                                dt.Rows.Add(0, ToDate(Ev.NumSec), Ev.ID, "", "A Only", TruncateStr(Ev.DN_From, 32), TruncateStr(Ev.DN_To, 32), Ev.DeviceName)
                            Else
                                dt.Rows.Add(0, ToDate(Ev.NumSec), Ev.ID, "", "A Only", TruncateStr(Ev.DN_From, 32), TruncateStr(Ev.DN_To, 32))
                            End If
                            c_Batch.bt_CallAssociationCallIDs.Add(Ev.ID.GetHashCode)
                        End If


                    End If
                End If
            Catch ex As Exception
                Log("Warning -- Our Debug -- Err=" & CleanPrintable(ex.Message))
            End Try

        Next
        ' Update runs once after the loop rather than once per added ID.
        c_Batch.bt_CallAssociationCallIDs.Update()

        tmr.Finished()
    End Sub

    Private Function GetCallAssociation(ByVal Start As Integer, ByVal Ver As String) As Integer
        ' This function looks for a later event with a different ID whose data contains Ver,
        ' giving up after 32 events that carry sdpver or port=xxxx
        Dim cnt As Integer = 0, i As Integer
        Dim EVID As String = c_AllEvents(Start).ID

        For i = Start + 1 To c_AllEvents.Count - 1
            Try
                With c_AllEvents(i)
                    ' Events with no MiscData or ID are skipped and do not count toward the limit.
                    If Not (.MiscData Is Nothing) And Not (.ID Is Nothing) Then
                        If .MiscData.Contains("sdpver") Or Regex.IsMatch(.MiscData, "port=\d+") Then   'Includes INVITE and SIP STATUS

                            cnt = cnt + 1
                            If Ver.Length > 0 And .MiscData.Contains(Ver) And Not .ID.Equals(EVID) Then
                                Return i
                            End If
                            ' cnt is raised before the match test, so the 33rd qualifying event is
                            ' still tested; only then does cnt reaching 33 end the search.
                            If cnt > 32 Then Return 0
                        End If
                    End If
                End With
            Catch Ex As Exception
                Log("Expetion" & CleanPrintable(Ex.Message))
                ' An exception is reported as no match.
                Return 0
            End Try
        Next
        Return 0
    End Function

    ''' <summary>
    ''' For a q931 ID, the first 17 characters are dropped and the minutes and seconds are appended;
    ''' with D at 10:05:07 and an ID whose tail after 17 characters is "ABC", the result is
    ''' "ABC-05:07". Such IDs need at least 17 characters.
    ''' </summary>
    Private Function ConvertID(ByVal CallID As String, ByVal D As Date) As String

        If CallID.StartsWith("q931") Then
            CallID = CallID.Substring(17) & "-" & Format(D, "mm:ss")
        End If
        Return CallID

    End Function

    Public Sub AuxCallAssociationstoDBforOpenBranch(ByVal dt As DataTable)
        Log("Start Aux Call Associations to DB for OpenBranch cnt=" & c_AllEvents.Count)
        Dim tmr As New clsProgramTimer("AuxCallAssociationstoDBforOpenBranch")
        Dim OtherSideInvite As Integer = -1
        Dim IDList As New List(Of String), IsList As New List(Of String), PRList As New List(Of String)


        Dim CallAssociationsFound As Integer = 0
        For I As Integer = 0 To c_AllEvents.Count - 1
            Dim Ev As EventData = c_AllEvents(I)
            ' Reset for each event so a match from an earlier event never carries over.
            OtherSideInvite = -1
            If Ev.Type.Equals("INVITE") Then
                ' The whole MiscData is the search text, so an INVITE with empty MiscData never
                ' matches because GetCallAssociation requires non-empty text.
                OtherSideInvite = GetCallAssociation(I, Ev.MiscData) '#28
                ' Maps "not found" from 0 to -1, the sentinel this loop tests.
                If OtherSideInvite = 0 Then OtherSideInvite = -1
            End If

            If OtherSideInvite <> -1 Then
                Dim Device As String = c_Batch.bt_Files.GetFileforNumber(Ev.File).DeviceName
                dt.Rows.Add(0, ToDate(Ev.NumSec), Ev.ID, c_AllEvents(OtherSideInvite).ID, "AB", Ev.DN_From, Ev.DN_To, Device)
                CallAssociationsFound = CallAssociationsFound + 1
            End If

        Next
        tmr.Finished(2)
    End Sub

    Public Sub AuxCallAssociationstoDB(ByVal dt As DataTable)
        Log("Start Aux Call Associations to DB cnt=" & c_AllEvents.Count)
        Dim tmr As New clsProgramTimer("AuxCallAssociationstoDB")
        Dim OtherSideInvite As Integer = -1
        Dim IDList As New List(Of String), IsList As New List(Of String), PRList As New List(Of String)


        Dim CallAssociationsFound As Integer = 0
        For I As Integer = 0 To c_AllEvents.Count - 1
            Dim Ev As EventData = c_AllEvents(I)
            OtherSideInvite = -1
            ' A received INVITE without a tag is paired with a later sent Setup, because
            ' Invite=False makes FindOtherSide look for Setup events.
            If Ev.Type.Equals("INVITE") And Ev.Direction.ToString.Equals("Recv") And Ev.MiscData.Contains("NoTag") Then
                OtherSideInvite = FindOtherSide(False, I, Ev.DN_To, Ev.DN_From) '#28
            End If
            ' A received Setup is paired with a later sent untagged INVITE.
            If Ev.Type.Equals("Setup") And Ev.Direction.ToString.Equals("Recv") Then
                OtherSideInvite = FindOtherSide(True, I, Ev.DN_To, Ev.DN_From) '#28
            End If

            If OtherSideInvite <> -1 Then
                Dim D As Date = ToDate(Ev.NumSec)
                Dim Device As String = c_Batch.bt_Files.GetFileforNumber(Ev.File).DeviceName
                ' Each ID is converted with its own event's MiscData as the suffix.
                dt.Rows.Add(0, D, ConvertID(Ev.ID, D, Ev.MiscData), ConvertID(c_AllEvents(OtherSideInvite).ID, D, c_AllEvents(OtherSideInvite).MiscData), "AB", Ev.DN_From, Ev.DN_To, Device)
                CallAssociationsFound = CallAssociationsFound + 1
            End If

        Next
        tmr.Finished(2)
    End Sub

    ''' <summary>
    ''' Same as the two-argument form but also appends Extra, so "ABC" at 10:05:07 with Extra "x"
    ''' becomes "ABC-05:07-x".
    ''' </summary>
    Private Function ConvertID(ByVal CallID As String, ByVal D As Date, ByVal Extra As String) As String

        If CallID.StartsWith("q931") Then
            CallID = CallID.Substring(17) & "-" & Format(D, "mm:ss") & "-" & Extra
        End If
        Return CallID

    End Function

    ''' <summary>
    ''' Returns the first candidate whose To and From both pass DNMatch. Failing that, it returns
    ''' the first candidate of the right type and direction, or -1 if there is none.
    ''' </summary>
    Private Function FindOtherSide(ByVal Invite As Boolean, ByVal Start As Integer, ByVal OrigTo As String, ByVal OrigFrom As String) As Integer
        Dim FirstOK As Integer = -1

        ' Looks at most 3000 events ahead; with Start=10 and 50 events it scans indexes 11 to 49.
        For I As Integer = Start + 1 To Min(Start + 3000, c_AllEvents.Count - 1)
            With c_AllEvents(I)
                If Invite Then

                    If .Type.Equals("INVITE") AndAlso .MiscData.Contains("NoTag") AndAlso .Direction.ToString.Equals("Send") Then
                        If DNMatch(OrigTo, .DN_To) And DNMatch(OrigFrom, .DN_From) Then
                            Return I
                        ElseIf FirstOK = -1 Then
                            FirstOK = I

                        End If
                    End If

                Else

                    If .Type.Equals("Setup") AndAlso .Direction.ToString.Equals("Send") Then
                        If DNMatch(OrigTo, .DN_To) And DNMatch(OrigFrom, .DN_From) Then
                            Return I
                        ElseIf FirstOK = -1 Then
                            FirstOK = I

                        End If
                    End If
                End If
            End With
        Next
        lg.LogDebug("FindOtherSide Failed Invite=" & Invite & " Start=" & Start & " OrigTo=" & OrigTo & " OrigFrom=" & OrigFrom & " id=" & c_AllEvents(Start).ID & " file=" & c_AllEvents(Start).File)
        ' The fallback candidate can pair calls whose numbers did not match.
        Return FirstOK
    End Function

    ''' <summary>
    ''' Empty numbers match anything. Otherwise a match needs equality or, when DN1 has more than 4
    ''' characters, DN2 containing DN1's last 4 characters: "5551234" matches "+15551234" through
    ''' "1234". A DN1 of 4 or fewer characters matches only by equality.
    ''' </summary>
    Private Function DNMatch(ByVal DN1 As String, ByVal DN2 As String) As Boolean
        If DN1.Equals("") Then Return True
        If DN2.Equals("") Then Return True
        If DN1.Equals(DN2) Then Return True
        If DN1.Length > 4 AndAlso DN2.Contains(DN1.Substring(DN1.Length - 4)) Then Return True

        Return False
    End Function
End Class
