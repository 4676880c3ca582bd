' Loads "key=value" lines from a text file into a dictionary, keeping only keys named in a
' whitelist built by the constructor. The constructor must run before InitOptions fills the
' dictionary. The Opt, OptDir, IntOpt and BoolOpt accessors then look keys up in lowercase and
' return a fallback value instead of throwing.
Imports System.IO

Public Class clsBatchOptions

    Public OptionsDirectoryName As String
    Public bt_StopBatch As Boolean = False
    Public bt_CurrentDeviceType As DevType
    Dim c_dct As New Dictionary(Of String, String)
    Dim c_ValidKeys As New List(Of String)
    ''' <summary>
    ''' Control is split into records on "|" and each record on ","; the second field, lowercased,
    ''' is whitelisted unless empty. For example, "a,Port|b," yields only "port". Each record needs
    ''' at least one comma.
    ''' </summary>
    Sub New(ByVal Control As String)
        For Each a In Control.Split("|"c)
            Dim v() = a.Split(","c)
            If Not v(1).Equals("") Then c_ValidKeys.Add(v(1).ToLower)
        Next
    End Sub

    Public Function Opt(ByVal s As String) As String
        Try
            If Not c_dct.ContainsKey(s.ToLower) Then
                Return ""
            End If
            Return c_dct.Item(s.ToLower).ToString
        Catch ex As Exception
            Log("Error -- Can not get opt=" + s)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Strips every trailing DirSep, so a value ending in two separators comes back with none.
    ''' </summary>
    Public Function OptDir(ByVal s As String) As String
        Dim tmp = Opt(s)
        While tmp.EndsWith(DirSep)
            tmp = RemoveLast(tmp)
        End While

        Return tmp
    End Function
    ''' <summary>
    ''' Returns -1 both for a missing key and for a value CInt cannot convert.
    ''' </summary>
    Public Function IntOpt(ByVal s As String) As Integer
        Try
            If Not c_dct.ContainsKey(s.ToLower) Then
                Return -1
            End If
            Return CInt(c_dct.Item(s.ToLower))
        Catch ex As Exception
            Log("Error -- Unable to Convert opt=" + s + " to integer")
            Return -1
        End Try
    End Function
    Public Function GetDictonary() As Generic.Dictionary(Of String, String)
        Return c_dct
    End Function

    Public Function BoolOpt(ByVal s As String, Optional ByVal [Default] As Boolean = False) As Boolean
        Dim tmp As String = ""
        Try
            If Not c_dct.ContainsKey(s.ToLower) Then
                Return [Default]
            End If
            tmp = c_dct.Item(s.ToLower).ToString.Trim()
            ' A blank value counts as unset and returns the default instead of reaching CBool.
            If tmp.Equals("") Then
                Return [Default]
            End If
            Return CBool(tmp)
        Catch ex As Exception
            Log("Error -- Unable to Convert opt=" + s + " to Boolean opt=" + tmp)
            Return [Default]
        End Try
    End Function

    Public Sub InitOptions(ByVal OptFileName As String, ByVal Startup As Boolean, ByVal AllKeys As Boolean)
        Try
            If Not File.Exists(OptFileName) Then
                LogNoConfigData(OptFileName)
                Exit Sub
            End If
            OptionsDirectoryName = Path.GetDirectoryName(OptFileName)
            Dim ar() As String = File.ReadAllLines(OptFileName)
            If ar.Length = 0 Then
                LogNoConfigData(OptFileName)
                Exit Sub
            End If
            ' Earlier options are cleared only once the file exists and has lines; otherwise the
            ' previous values stay.
            c_dct.Clear()
            Dim dct As Generic.Dictionary(Of String, String)
            For Each s In ar
                dct = c_dct
                Dim v() As String = Split(s, "=")

                ' A line with no "=" or with more than one is skipped, so a value containing "="
                ' is dropped.
                If v.Length = 2 Then
                    v(0) = v(0).Trim.ToLower
                    v(1) = v(1).Trim
                    ' AllKeys bypasses the whitelist.
                    If c_ValidKeys.Contains(v(0)) Or AllKeys Then
                        ' The first occurrence of a key wins.
                        If dct.ContainsKey(v(0)) Then
                            lg.log("Warning -- Duplicate Option " + v(0) + " in file=" + OptFileName)
                        Else
                            dct.Add(v(0), v(1))
                        End If
                    End If
                End If

            Next
        Catch ex As Exception
            Log("InitOptions", ex, "")
        End Try
    End Sub



    Private Sub LogNoConfigData(ByVal OptFileName As String)
        Log("No Configurtion data for " + OptFileName)

    End Sub


End Class
