' Assigns each SIP message type a one-character code and counts how often each type is seen, so
' calls can be stored as compact strings of codes and turned back into names. TypetoCode is the
' entry point while parsing: it finds or creates the type, raises its count and returns the code.
' The Codesto* functions expand code strings for display, and MsgCountstoDT, MsgCountstoDB and
' SaveMSGCounts export the counts. The constructor reloads a saved table, so the same type keeps
' the same code between runs. Type lookups and FindRow use Option Compare Text, so type names
' match case-insensitively.
Option Compare Text

Imports System.Text

Friend Class clsCodes

    ''' <summary>
    ''' Kept in creation order; every lookup scans the whole list.
    ''' </summary>
    Private MsgTypes As New List(Of MsgType)
    ''' <summary>
    ''' Character code of the last code handed out; 64 is one below "A", so the first new type on an
    ''' empty list gets "A".
    ''' </summary>
    Private LastCode As Integer = 64

    Private Class MsgType
        Public Type As String
        Public Count As Long
        Public Code As Char
    End Class

    ''' <summary>
    ''' Rows are read as column 1 type, 2 code and 3 count, the layout MsgCountstoDT writes.
    ''' LastCode takes the last row's code, so new types continue after it; with Nothing the list
    ''' stays empty and numbering starts at "A".
    ''' </summary>
    Public Sub New(ByVal OirgData As DataTable)
        If OirgData Is Nothing = False Then
            Dim mt As MsgType
            For Each r As DataRow In OirgData.Rows
                mt = New MsgType
                With mt
                    .Type = r(1).ToString
                    .Code = CChar(r(2))
                    .Count = CInt(r(3))
                End With
                MsgTypes.Add(mt)
                LastCode = Asc(mt.Code)
            Next
        End If
    End Sub
    ''' <summary>
    ''' A soft clear zeroes the counts but keeps the type-to-code mapping. A hard clear drops all
    ''' types and restarts codes at "A", so strings encoded earlier no longer decode.
    ''' </summary>
    Public Sub ClearCodes(ByVal HardClear As Boolean)
        For Each MsgType As MsgType In MsgTypes
            MsgType.Count = 0
        Next
        If HardClear Then
            MsgTypes.Clear()
            LastCode = 64
        End If
    End Sub
    ''' <summary>
    ''' Codes up to 127 print as the character itself, and an unknown code gives "?".
    ''' </summary>
    Private Function CodetoPrintableShort(ByVal Code As Char) As String
        For Each MsgType As MsgType In MsgTypes
            If String.Equals(MsgType.Code, Code, StringComparison.Ordinal) Then
                If Asc(Code) > 127 Then
                    ' Codes above 127 print as "." plus the first three letters of the type, or
                    ' all of a shorter one.
                    Return "." & Left(MsgType.Type, 3)
                Else
                    Return Code
                End If
            End If
        Next
        Return "?"
    End Function

    ''' <summary>
    ''' This converts an internal ASCII code that represents a SIP message type to something you can print on the screen or in a file
    ''' </summary>
    Private Function CodetoPrintable(ByVal Code As Char) As String
        For Each MsgType As MsgType In MsgTypes
            If String.Equals(MsgType.Code, Code, StringComparison.Ordinal) Then
                If Asc(Code) > 127 Then
                    Return "." & Left(MsgType.Type, 3)
                Else
                    Return MsgType.Type
                End If
            End If
        Next
        Return "Unknown"
    End Function
    ''' <summary>
    ''' Returns the full type name whatever the code value, or "Unknown".
    ''' </summary>
    Private Function CodetoString(ByVal Code As Char) As String
        For Each MsgType As MsgType In MsgTypes
            If String.Equals(MsgType.Code, Code, StringComparison.Ordinal) Then
                Return MsgType.Type
            End If
        Next
        Return "Unknown"
    End Function

    ''' <summary>
    ''' Save results to CSV file
    ''' </summary>
    Public Sub SaveMSGCounts(ByVal FileName As String)
        Dim Sb As New StringBuilder
        Sb.Append("Type" & "," & "Count" & vbCrLf)
        For Each MT As MsgType In MsgTypes
            Sb.Append(MT.Type & "," & CStr(MT.Count) & vbCrLf)
        Next
        modGeneral.WriteExcelFile(FileName, Sb.ToString)
    End Sub

    ''' <summary>
    ''' Counts above 11,000,000 are logged and reset to zero before being written; each row is 0,
    ''' type, code, count.
    ''' </summary>
    Public Sub MsgCountstoDT(ByVal dt As DataTable)
        Dim i As Integer = 1
        Dim Msg As MsgType
        For Each Msg In MsgTypes
            If Msg.Count > 11000000 Then
                Log("Error -- Found " & CStr(Msg.Count) & " SIP Messages of type " & Msg.Type)
                Msg.Count = 0
            End If
            dt.Rows.Add(0, Msg.Type, Msg.Code, Msg.Count)
            i += 1
        Next
    End Sub
    ''' <summary>
    ''' Rows are matched to the stored table by type name. A match has its count replaced, not added
    ''' to; an unmatched type is appended with index 0.
    ''' </summary>
    Public Sub MsgCountstoDB(ByVal dt As DataTable, ByVal DB As DataBase)
        Dim dtDB As DataTable = DB.DBtoDT(dt.TableName)
        Dim idx As Integer
        Dim r As DataRow
        Dim t As DataRow
        For Each r In dt.Rows
            idx = FindRow(dtDB, r(1).ToString)
            If idx < 0 Then
                t = dtDB.Rows.Add
                t(0) = 0
                t(1) = r(1).ToString
                t(2) = r(2).ToString
                t(3) = r(3).ToString
            Else
                dtDB.Rows(idx)(3) = CInt(r(3).ToString)
            End If

        Next
        DB.DTtoDB(dtDB)
    End Sub

    ''' <summary>
    ''' Returns the first row whose column 1 matches, or -1; the comparison is case-insensitive
    ''' under Option Compare Text.
    ''' </summary>
    Public Function FindRow(ByVal dt As DataTable, ByVal s As String) As Integer
        For i As Integer = 0 To dt.Rows.Count - 1
            If dt.Rows(i)(1).ToString = s Then Return i
        Next
        Return -1
    End Function

    Public Function CodestoString(ByVal Codes As String) As String
        ' Each code becomes its type name followed by a comma, and the joined string goes through
        ' RemoveLast; codes "AB" for types INVITE and ACK build "INVITE,ACK,".
        If Codes.Equals("") Then Return "No Messages"
        Dim sb As New StringBuilder
        For Each c As Char In Codes.ToCharArray
            sb.Append(CodetoString(c))
            sb.Append(",")
        Next
        Return RemoveLast(sb.ToString)
    End Function

    Public Function CodestoPrintable(ByVal Codes As String) As String
        Dim sb As New StringBuilder
        For Each c As Char In Codes.ToCharArray
            ' Only codes above 127 are looked up; lower ones are already printable and are copied
            ' unchanged.
            If Asc(c) > 127 Then
                sb.Append(CodetoPrintable(c))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString
    End Function
    Public Function CodestoPrintableShort(ByVal Codes As String) As String
        Dim sb As New StringBuilder
        For Each c As Char In Codes.ToCharArray
            sb.Append(CodetoPrintableShort(c))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' With Count False the lookup still returns or creates the code without counting. A count over
    ''' 10,000,000 is logged and reset to zero.
    ''' </summary>
    Public Function TypetoCode(ByVal Type As String, ByVal Count As Boolean) As Char
        Dim mt As MsgType

        For Each mt In MsgTypes
            If mt.Type = Type Then
                If Count Then
                    mt.Count += 1
                End If
                If mt.Count > 10000000 Then
                    Log("Error -- Found " & CStr(mt.Count) & " SIP Messages of type " & mt.Type)
                    mt.Count = 0
                End If
                Return mt.Code
            End If
        Next
        mt = New MsgType
        mt.Count = 0
        If Count Then
            mt.Count += 1
        End If
        With mt
            .Type = Type
            ' Only a type of three or more characters has its first three tested.
            If Type.Length >= 3 Then IsNumeric(Type.Substring(0, 3))
            ' Codes run "A" to "Z", then "a" to "z", then 128 and up: after "z" (122) the value is
            ' moved to 127 and raised to 128. Moving 122 first keeps it away from the "Z" test,
            ' which matches "z" under Option Compare Text.
            If LastCode = 122 Then
                LastCode = 127  '  then I can start transitioning data ...
            End If

            If Chr(LastCode) = "Z" Then
                LastCode = 97
            Else
                LastCode += 1
            End If
            .Code = Chr(LastCode)
        End With
        MsgTypes.Add(mt)
        ' New codes are logged only once more than 40 types exist.
        If MsgTypes.Count > 40 Then
            Log("Add new Code code=" & CodetoPrintableShort(mt.Code) & " msg=" & Type)
        End If
        Return mt.Code
    End Function

End Class
