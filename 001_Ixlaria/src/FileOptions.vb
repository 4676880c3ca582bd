' Gives each message type name a one-character code and counts how often each type is seen, so a
' run of messages can be kept as a short code string and expanded back to names or readable text.
' TypetoCode both looks up and allocates codes, and the Codesto functions decode code strings. The
' counts leave as CSV text, as DataTable rows, or as a merge into the database table. MsgTypes and
' LastCode are the state these methods share. A second class compresses one file on a background
' thread.
Option Compare Text
Option Explicit On

Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Text
Imports System.IO
Friend Class clsCodes
    ''' <summary>
    ''' Known types in the order they were added. Every lookup scans this list. Codes are compared
    ''' ordinally, while type names use the file's case-insensitive text comparison.
    ''' </summary>
    Private MsgTypes As List(Of MsgType) = New List(Of MsgType)
    Private Class MsgType
        Public Type As String
        Public Count As Long
        Public Code As Char
    End Class
    ''' <summary>
    ''' Character code of the last code handed out. Starting at "@", the character just before "A",
    ''' makes the first new code "A".
    ''' </summary>
    Private LastCode As Integer = Asc("@")

    ''' <summary>
    ''' Reads the type name from column 1, the code from column 2 and the count from column 3, the
    ''' same layout MsgCountstoDT writes. Column 0 is ignored, and a null table leaves the list
    ''' empty.
    ''' </summary>
    Public Sub New(ByVal OirgData As DataTable)
        Dim mt As MsgType
        If OirgData IsNot Nothing Then
            For Each dr As DataRow In OirgData.Rows
                mt = New MsgType
                mt.Type = dr(1).ToString
                mt.Code = dr(2)
                mt.Count = CInt(dr(3))
                MsgTypes.Add(mt)
                ' New codes continue after the code of the last row read. Rows therefore have to
                ' come in the order their codes were given out, or later codes may repeat earlier
                ' ones.
                LastCode = Asc(mt.Code)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Zeroes every count. A hard clear also forgets all types and restarts code allocation at "A".
    ''' </summary>
    Public Sub ClearCodes(ByVal HardClear As Boolean)
        For Each mt As MsgType In MsgTypes
            mt.Count = 0
        Next
        If HardClear Then
            MsgTypes.Clear()
            LastCode = Asc("@")
        End If
    End Sub
    ''' <summary>
    ''' Codes above 127 show as "." plus the first three characters of the type name, or all of a
    ''' shorter one. Unknown codes show as "?".
    ''' </summary>
    Private Function CodetoPrintableShort(ByVal Code As Char) As String
        For Each mt As MsgType In MsgTypes
            If String.Equals(mt.Code, Code, StringComparison.Ordinal) Then
                If Asc(Code) > 127 Then
                    Return "." & Left(mt.Type, 3)
                Else
                    Return Code
                End If
            End If
        Next
        Return "?"
    End Function
    ''' <summary>
    ''' A known code up to 127 gives the full type name. A code above 127 gives "." and up to three
    ''' characters of the name. An unknown code gives "Unknown".
    ''' </summary>
    Private Function CodetoPrintable(ByVal Code As Char) As String
        For Each mt As MsgType In MsgTypes
            If String.Equals(mt.Code, Code, StringComparison.Ordinal) Then
                If Asc(Code) > 127 Then
                    Return "." & Left(mt.Type, 3)
                Else
                    Return mt.Type
                End If
            End If
        Next
        Return "Unknown"
    End Function

    Private Function CodetoString(ByVal Code As Char) As String
        For Each mt As MsgType In MsgTypes
            If String.Equals(mt.Code, Code, StringComparison.Ordinal) Then
                Return mt.Type
            End If
        Next
        Return "Unknown"
    End Function
    ''' <summary>
    ''' Builds CSV text with a "Type,Count" header and one line per type, in the order the types
    ''' were added.
    ''' </summary>
    Public Sub SaveMSGCounts(ByVal FileName As String)
        Dim sb As New StringBuilder
        sb.Append("Type,Count" + vbCrLf)
        For Each mt As MsgType In MsgTypes
            sb.Append(mt.Type & "," & CStr(mt.Count) & vbCrLf)
        Next
        WriteExcelFile(FileName, sb.ToString)
    End Sub
    Public Sub MsgCountstoDT(ByVal dt As DataTable)
        Dim i As Integer = 1

        For Each mt As MsgType In MsgTypes
            dt.Rows.Add(New Object() {0, mt.Type, mt.Code, mt.Count})
            i += 1
        Next

    End Sub
    ''' <summary>
    ''' Merges this run's counts into the stored table named dt.TableName, matching rows by the type
    ''' name in column 1. A new type is appended with its code and count, and a known one has the
    ''' counts added, so a stored 5 plus a new 3 saves 8. The whole table is then written back.
    ''' </summary>
    Public Sub MsgCountstoDB(ByVal dt As DataTable, ByVal DB As DataBase)
        Dim ORgdt As DataTable = DB.DBtoDT(dt.TableName)
        Dim ix As Integer
        Dim nr As DataRow
        Dim val As Integer
        For Each dr As DataRow In dt.Rows
            ix = FindRow(ORgdt, dr(1).ToString)
            If ix < 0 Then
                nr = ORgdt.Rows.Add()
                nr(0) = 0
                nr(1) = dr(1).ToString
                nr(2) = dr(2).ToString
                nr(3) = dr(3).ToString
            Else
                val = ORgdt.Rows(ix)(3).ToString
                If val <> 0 Then
                    ORgdt.Rows(ix)(3) = CInt(dr(3).ToString) + val
                Else
                    ORgdt.Rows(ix)(3) = CInt(dr(3).ToString)
                End If
            End If
        Next
        DB.DTtoDB(ORgdt)
    End Sub
    ''' <summary>
    ''' Returns the first row whose column 1 equals s, compared without regard to case under Option
    ''' Compare Text, or -1 when no row matches.
    ''' </summary>
    Public Function FindRow(ByVal dt As DataTable, ByVal s As String) As Integer
        Dim i As Integer

        For i = 0 To dt.Rows.Count - 1
            If dt.Rows(i)(1).ToString = s Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Each code becomes its type name, or "Unknown", followed by a comma, and the joined text is
    ''' passed through RemoveLast.
    ''' </summary>
    Public Function CodestoString(ByVal Codes As String) As String
        Dim c As Char
        Dim sb As StringBuilder

        If Codes.Equals("") Then Return "No Messages"
        sb = New StringBuilder
        For Each c In Codes.ToCharArray
            sb.Append(CodetoString(c))
            sb.Append(",")
        Next
        Return RemoveLast(sb.ToString)
    End Function

    ''' <summary>
    ''' Keeps ASCII codes as they are and replaces each code above 127 with its "." short form.
    ''' </summary>
    Public Function CodestoPrintable(ByVal Codes As String) As String
        Dim sb As StringBuilder
        Dim c As Char

        sb = New StringBuilder
        For Each c In Codes.ToCharArray
            If Asc(c) > 127 Then
                sb.Append(CodetoPrintable(c))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString
    End Function
    Public Function CodestoPrintableShort(ByVal Codes As String) As String
        Dim sb As StringBuilder
        Dim c As Char

        sb = New StringBuilder
        For Each c In Codes.ToCharArray
            sb.Append(CodetoPrintableShort(c))
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Returns the code for a type and adds the type with a fresh code when it is unknown. With
    ''' Count set, the type's count rises by one, so a new type starts at 1, and otherwise at 0. The
    ''' type match ignores case.
    ''' </summary>
    Public Function TypetoCode(ByVal Type As String, ByVal Count As Boolean) As Char
        Dim mt As MsgType
        For Each mt In MsgTypes
            If mt.Type = Type Then
                If Count Then
                    mt.Count += 1
                End If
                Return mt.Code
            End If
        Next
        mt = New MsgType
        mt.Count = 0
        If Count Then
            mt.Count += 1
        End If
        mt.Type = Type
        If Type.Length >= 3 AndAlso IsNumeric(Type.Substring(0, 3)) Then
        End If

        ' Codes run from "A" to "Z", then "a" to "z", then past 127. After "Z" (90) comes "a"
        ' (97). After "z" (122), LastCode is set to 127, so the increment gives 128.
        If LastCode = Asc("z") Then
            LastCode = 127
        End If
        If Chr(LastCode) = "Z" Then
            LastCode = Asc("a")
        Else
            LastCode += 1
        End If
        mt.Code = Chr(LastCode)
        MsgTypes.Add(mt)
        If MsgTypes.Count > 37 Then
            'SIP auth headers was getting two codes "." and "-"
            Log("Add new Code code=" + CodetoPrintableShort(mt.Code) + " msg=" + Type)
        End If

        Return mt.Code
    End Function
End Class
Friend Class clsCompressBackGround
    Private c_InFile As String
    Private c_OutFile As String
    Private c_th As Thread
    Sub New(ByVal In_FileName As String, ByVal Out_FileName As String)
        c_InFile = In_FileName
        c_OutFile = Out_FileName

        ' The constructor starts the compression at once, and as a background thread it does not
        ' keep the process alive.
        c_th = New Threading.Thread(AddressOf ThreadCompressFile)
        c_th.Name = "CompressFileBackGround"
        c_th.IsBackground = True
        c_th.Start()
    End Sub
    Public Sub ThreadCompressFile()
        Log("Compress in background file=" & c_InFile)
        CompressFile(c_InFile, c_OutFile, False)
        c_th.Abort()
    End Sub

End Class
