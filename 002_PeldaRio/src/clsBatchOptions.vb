' Loads key=value lines from an options file into a dictionary and answers typed lookups from it.
' The constructor's pipe-separated control string decides which keys are accepted, unless AllKeys
' is set. Lookups lowercase the name asked for, matching how InitOptions stores keys. Missing or
' unconvertible values fall back to "", -1 or a caller default. InitOptions or SetDictonary must
' run before lookups find anything, and SetupVariables then compiles two regex options onto a
' batch object.
Option Compare Text
Imports System.IO
Imports System.Text.RegularExpressions


Friend Class clsBatchOptions
	Public OptionsDirectoryName As String
	Private c_dct As New Dictionary(Of String, String)
	Private c_ValidKeys As New List(Of String)

	''' <summary>
	''' Each entry is split on commas and its second field is read without a check, so every entry
	''' needs at least one comma; for example "a,Debug,x|b,,y" accepts only "debug".
	''' </summary>
	Public Sub New(ByVal Control As String)
		For Each s As String In Control.Split("|"c)
			Dim elements() As String = s.Split(","c)
			'                    Command   ,     Option              ,            Variable
			If Not elements(1).Equals("") Then c_ValidKeys.Add(elements(1).ToLower)
		Next
		
	End Sub

	''' <summary>
	''' Only the reference is stored, so a later InitOptions Clear empties the caller's dictionary
	''' too.
	''' </summary>
	Public Sub SetDictonary(ByVal dct As Dictionary(Of String, String))
		c_dct = dct
	End Sub

	Public Function GetDictonary() As Dictionary(Of String, String)
		Return c_dct
	End Function

	Public Function AllOpts() As String
		Dim s As String = ""
		For Each key As String In c_dct.Keys
			' Option Compare Text makes this skip match "Password" in any case; the result keeps a
			' trailing ", ".
			If key = "password" Then Continue For
			s += key & "=" & c_dct(key).ToString & ", "
		Next
		Return s
	End Function

	Public Function Opt(ByVal s As String) As String
		Try
			If Not c_dct.ContainsKey(s.ToLower) Then
				Return ""
			End If
			Return c_dct(s.ToLower).ToString
		Catch ex As Exception
			Log("Error -- Can not get opt=" & s)
			Return ""
		End Try
	End Function

	''' <summary>
	''' Loops until no trailing DirSep remains, so repeated separators are all removed.
	''' </summary>
	Public Function OptDir(ByVal s As String) As String
		Dim s1 As String = Opt(s)
		Do
			If s1.EndsWith(DirSep) Then
				s1 = RemoveLast(s1)
			Else
				Return s1
			End If
		Loop
	End Function

	''' <summary>
	''' -1 means both missing and unconvertible, and cannot be told apart from a stored -1.
	''' </summary>
	Public Function IntOpt(ByVal s As String) As Integer
		Try
			If Not c_dct.ContainsKey(s.ToLower) Then
				Return -1
			End If
			Return CInt(c_dct(s.ToLower))
		Catch ex As Exception
			Log("Error -- Unable to Convert opt=" & s & " to integer")
			Return -1
		End Try
	End Function

	Public Function GetMaskedOPT(ByVal s As String, ByVal Mask As Integer) As Boolean
		Dim iOpt As Integer = IntOpt(s)
		' A missing or bad option becomes 0, so it tests false for every mask; for example, 6 with
		' Mask 2 gives True and with Mask 1 gives False.
		If iOpt < 0 Then iOpt = 0
		If (iOpt And Mask) = 0 Then Return False
		Return True
	End Function

	Public Function BoolOpt(ByVal s As String, Optional ByVal [Default] As Boolean = False) As Boolean
		Dim s1 As String = ""
		Try
			If Not c_dct.ContainsKey(s.ToLower) Then
				Return [Default]
			End If
			s1 = c_dct(s.ToLower).ToString.Trim
			If s1.Equals("") Then
				Return [Default]
			End If
			' Text that CBool rejects lands in the Catch and yields Default.
			Return CBool(s1)
		Catch ex As Exception
			Log("Error -- Unable to Convert opt=" & s & " to Boolean opt=" & s1)
			Return [Default]
		End Try
	End Function

	Public Sub InitOptions(ByVal OptFileName As String, ByVal Startup As Boolean, ByVal AllKeys As Boolean, Optional ByVal RAMDriveUsage As Boolean = False)
		Try
			If Not File.Exists(OptFileName) Then
				StopNoConfigData(Startup)
				Exit Sub
			End If
			OptionsDirectoryName = Path.GetDirectoryName(OptFileName)
			Dim lines() As String = File.ReadAllLines(OptFileName)
			If lines.Length = 0 Then
				StopNoConfigData(Startup)
				Exit Sub
			End If
			c_dct.Clear()

            For Each line As String In lines
                Dim elements() As String = Split(line, "=")
                ' A line must contain exactly one "=", so a value that itself contains "=" drops
                ' the whole line.
                If elements.Length = 2 Then
                    elements(0) = elements(0).Trim.ToLower()
                    elements(1) = elements(1).Trim()
                    If c_ValidKeys.Contains(elements(0)) Or AllKeys Then
                        ' An "rg" key is rebuilt from "rg_" plus part of its value, so several rg
                        ' lines can coexist.
                        If elements(0) = "rg" Then
                            elements(0) = "rg_" & GetSubstr(elements(1), "", "|")
                        End If
                        ' The first occurrence wins; later duplicates are only logged.
                        If c_dct.ContainsKey(elements(0)) Then
                            lg.LogOnce("Warning -- Duplicate Option " & elements(0) & " in file=" & OptFileName)
                        Else
                            c_dct.Add(elements(0), elements(1))
                        End If
                    End If
                End If
            Next
			' Only True overrides; False leaves any value from the file.
			If RAMDriveUsage Then
				c_dct("RAMDriveUsage".ToLower) = RAMDriveUsage.ToString
			End If
			' Read after loading so the file value, defaulting to True, sets the shared flag.
			Opt_Save_Sub_Notify = BoolOpt("SubNotifytoDB", True)
		Catch ex As Exception
			Log("InitOptions", ex, "")
		End Try
	End Sub

	Private Sub StopNoConfigData(ByVal StopifNoConfig As Boolean)
		If StopifNoConfig Then
			Log(" --------------------- No Configurtion data -----------------------")
			Log("")
			Log("                             Stopping")
			Log("")
			Log(" ------------------------------------------------------------------")
			My.Forms.frmMain.Close()
		Else
			Log("No Configurtion data")
		End If
	End Sub

	Public Sub SetupVariables(ByVal Batch As clsBatchforLogs)
		With Me
            Dim DumpingRegister As String = .Opt("Opt_Dump_Register_Regexp").Trim
            If Not DumpingRegister.Equals("") Then
                Try
                    ' On an invalid pattern the assignment is skipped, so Batch keeps its previous
                    ' regex.
                    Batch.Opt_Dump_Register_Regexp = New Regex(DumpingRegister)
                Catch
                    lg.LogOnce("Error -- Invalid Regular Express for Register Dump Regexp=" & DumpingRegister)
                End Try
            Else
                Batch.Opt_Dump_Register_Regexp = Nothing
            End If
            Dim DumpingSIP As String = .Opt("Opt_Dump_SIP_Regexp").Trim
            If Not DumpingSIP.Equals("") Then
                Try
                    Batch.Opt_Dump_SIP_Regexp = New Regex(DumpingSIP)
                Catch
                    lg.LogOnce("Error -- Invalid Regular Express for SIP Dump Regexp=" & DumpingSIP)
                End Try
            Else
                Batch.Opt_Dump_SIP_Regexp = Nothing
            End If

		End With
	End Sub
	
End Class
