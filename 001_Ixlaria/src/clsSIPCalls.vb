' Gathers parsed SIP messages into one record per Call-ID, storing each message type as a single
' code character from c_Codes, and later turns those records into table rows with a disposition
' such as Answered or Busy. AddType is fed one message at a time into a Hashtable chosen by the
' caller (c_CallIds or c_CallIds_options). Messages timed before a call's start collect in a
' separate Negative record, which FixupNegative puts in front when rows are written. CleanUp
' merges Call-IDs found in both tables, CompressCalls tallies sequences for CallCountstoDT, and
' DBCallstoDT, registered with the batch in the constructor, emits the rows. GetDisposition strips
' fixed code patterns, then tries regular expressions in list order, caching hits until
' CleanDumpDispositions writes them out.
Option Compare Text
Option Strict On
Option Explicit On
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Text

Public Class clsSIPCalls

	''' <summary>
	''' One message sequence: Value holds the names joined with commas, Coded holds the matching
	''' code characters in order, and Count holds how many calls matched it, as adjusted by
	''' IsCallValid.
	''' </summary>
	Private Class ValidCase
		Public Value As String
		Public Coded As String
		Public Count As Integer
	End Class

	''' <summary>
	''' A class rather than a structure, so the copy of CallIDInfo that SetNegative receives still
	''' points to the same object the hashtable entry holds, and its changes persist without a
	''' write-back.
	''' </summary>
	Private Class NegCallIDInfo 'For Negative Duration Calls need to compress the messages
		Friend Messages As String
		Friend FileIds As String
		Friend DN_A, DN_B, Contact As String
		Friend LastNumSec, StartNumSec, Usec As Integer
		Friend IP_A, IP_B As IPEndPoint
		Friend Device As String
		Friend MessageOverFlow As Boolean
	End Class

	''' <summary>
	''' A value type, so reading it from a Hashtable yields a copy and AddType must store the
	''' changed copy back under the Call-ID. A missing key converts to a default instance with every
	''' field Nothing or 0, which is how a new Call-ID starts.
	''' </summary>
	Private Structure CallIDInfo
		Public Messages As String
		Public FileIds As String
		Public DN_A, DN_B, Contact As String
		Public LastNumSec, StartNumSec, Usec As Integer
		Public IP_A, IP_B As IPEndPoint
		Public Device As String
		Public MessageOverFlow As Boolean
		''' <summary>
		''' Created only when a message arrives with a time earlier than StartNumSec; FixupNegative
		''' merges it in front of this record.
		''' </summary>
		Public Negative As NegCallIDInfo
		Public FromName As String
		Public ToName As String
		Public ContactName As String
		Public PAssertedName As String
	End Structure

	''' <summary>
	''' Converts message type names to single code characters and back; every sequence, case and
	''' pattern in this class is built from its codes.
	''' </summary>
	Private c_Codes As clsCodes

	Private c_Batch As clsBatch

	Private c_ValidCases As System.Collections.Generic.List(Of ValidCase)
	Private c_ValidCallIds As Hashtable
	''' <summary>
	''' Comma-terminated list of the coded configured cases, such as "abc,ad,", which CallCountstoDT
	''' searches to mark a sequence as valid.
	''' </summary>
	Private c_ValidCasesString As String

	''' <summary>
	''' Sequences seen in c_CallIds with their call counts, rebuilt by CompressCalls and written by
	''' CallCountstoDT.
	''' </summary>
	Private c_CallCases As System.Collections.Generic.List(Of ValidCase)
	''' <summary>
	''' Maps each Call-ID to a boxed CallIDInfo. It is filled through AddType and read by
	''' DBCallstoDT for the call tables, while c_CallIds_options serves the options tables.
	''' </summary>
	Friend c_CallIds As Hashtable
	Friend c_CallIds_options As Hashtable

	Private c_RemovedCalls As Integer
	''' <summary>
	''' Clear resets c_Compress but leaves c_Clean set, so CleanUp does its work once per instance,
	''' while CompressCalls can run again after each Clear.
	''' </summary>
	Private c_Clean As Boolean
	Private c_Compress As Boolean

	Private IsAMD64 As Boolean

	Public FENNOTIXConfigPath As String
	Public TracedataDir As String


	''' <summary>
	''' As 002's: c_Codes is built first (from the stored SIPSig codes), then message types, valid
	''' cases and dispositions are coded against it. The batch then writes the calls (CallID, or
	''' AuxCallID for the devices other than H8K), the OPTIONS exchanges and the codes.
	''' </summary>
	Public Sub New(ByVal ValidCallCases() As String, ByVal SIPSIGDT As DataTable, ByVal Batch As clsBatch)
		c_Batch = Batch
		' c_Codes must exist before InitMsgTypes, NewCallCase and SetupDisposition run, since all
		' three code names through it.
		c_Codes = New clsCodes(SIPSIGDT)
		c_ValidCases = New System.Collections.Generic.List(Of ValidCase)
		c_CallCases = New System.Collections.Generic.List(Of ValidCase)
		c_ValidCallIds = New Hashtable
		c_CallIds = New Hashtable
		c_CallIds_options = New Hashtable
		Dispositions = New Generic.List(Of Disposition)
		FoundDispositions = New Hashtable
		InitMsgTypes()
		If ValidCallCases IsNot Nothing Then
			For Each VC As String In ValidCallCases
				' Empty entries are skipped; each remaining entry becomes a coded case with a
				' count of zero.
				If VC.Length <> 0 Then NewCallCase(VC, c_ValidCases, False)
			Next
			For Each CC As ValidCase In c_ValidCases
				c_ValidCasesString &= CC.Coded & ","
			Next
		End If
		' Runs after InitMsgTypes, so the standard names already have codes when the patterns are
		' coded.
		SetupDisposition()
		' Call tables and options tables both use DBCallstoDT, which picks c_CallIds or
		' c_CallIds_options from the table name.
		If Batch.bt_CurrentDeviceType = DevType.H8K Then
			Batch.AddBatchData(dbTable.CallID, AddressOf DBCallstoDT, "", True, True, True, False, "Index,IPNumA,IPNumB|Start|Asc")
			Batch.AddBatchData(dbTable.OptionMessages, AddressOf DBCallstoDT, "", True, True, True, False, "Index,IPNumA,IPNumB|Start|Asc")
		Else
			Batch.AddBatchData(dbTable.AuxCallID, AddressOf DBCallstoDT, "", True, True, True, True, "Index,IPNumA,IPNumB|Start|Asc")
			Batch.AddBatchData(dbTable.AuxOptionMessages, AddressOf DBCallstoDT, "", True, True, True, True, "Index,IPNumA,IPNumB|Start|Asc")
		End If
		Batch.AddBatchData(dbTable.SIPSig, AddressOf c_Codes.MsgCountstoDT, "", True, True, True, True, "Index|Message|Asc")
		Batch.AddExtraBatchData(dbTable.SIPSig, AddressOf c_Codes.MsgCountstoDB)
	End Sub

	''' <summary>
	''' HardClear is only passed on to c_Codes. Configured cases keep their definitions with counts
	''' set to 0, and neither c_CallIds_options nor the disposition cache is cleared here.
	''' </summary>
	Public Sub Clear(ByVal HardClear As Boolean)
		For Each Case1 As ValidCase In c_ValidCases
			Case1.Count = 0
		Next

		c_Codes.ClearCodes(HardClear)
		c_CallCases.Clear()
		c_CallIds.Clear()
		c_ValidCallIds.Clear()
		c_RemovedCalls = 0
		c_Compress = False

	End Sub


	''' <summary>
	''' Counts the calls held in both tables; a Call-ID present in both is counted twice until
	''' CleanUp merges it.
	''' </summary>
	Public Function Count() As Integer
		Return c_ValidCallIds.Count + c_CallIds.Count
	End Function

	''' <summary>
	''' Trims the comma-separated names, codes each non-empty one and appends a ValidCase to Lst.
	''' For "INVITE,,ACK", Coded has two characters while Value keeps "INVITE,,ACK". On an exception
	''' the error is logged and nothing is added.
	''' </summary>
	Private Sub NewCallCase(ByVal CallCase As String, ByVal Lst As System.Collections.Generic.List(Of ValidCase), ByVal CountFlag As Boolean)
		Try
			CallCase = Trim(CallCase)
			If CallCase.Equals("") Then Return
			Dim newCall As String = ""
			Dim newCall2 As ValidCase
			Dim s() As String = Split(CallCase, ",")
			For Each Ns As String In s
				If Ns <> "" Then newCall += CStr(c_Codes.TypetoCode(Ns, CountFlag))
			Next
			newCall2 = New ValidCase
			newCall2.Value = Join(s, ",")
			newCall2.Count = 0
			newCall2.Coded = newCall
			Lst.Add(newCall2)
		Catch ex As Exception
			modGeneral.Log("clsSIPCalls.NewCallCase", ex, "CallCase.len=" & CStr(CallCase.Length) & " Valid Cases=" & CStr(Lst.Count) & " CallCase=" & TruncateStr(CallCase, 25, "..."))
		End Try
	End Sub

	''' <summary>
	''' Appends one message's code to the record for SIP.CallID in l_CallIds and fills any unset
	''' fields from the message. Returns True only when this message is the first code in the
	''' record; empty request lines or Call-IDs, overflowed records and exceptions give False.
	''' </summary>
	Public Function AddType(SIP As clsSIPParse, FileID As String, NumSec As Integer, USec As Integer, ipa As IPEndPoint, ipb As IPEndPoint, ByRef l_CallIds As Hashtable) As Boolean
		Try
			Dim l_CallId As String = SIP.CallID
			If SIP.RequestLine.Equals("") Then
				modGeneral.Log("Warning -- Invalid Message type=<" & SIP.RequestLine & "> Call ID=<" & SIP.CallID & "> id=" & FileID)
				Return False
			End If
			If SIP.CallID.Equals("") Then
				modGeneral.Log("Warning -- Invalid Call ID=<" & l_CallId & "> type=<" & SIP.RequestLine & "> id=" & FileID)
				Return False
			End If
			Dim C As Char = c_Codes.TypetoCode(SIP.MSGType, True)
			Dim Info As CallIDInfo = CType(l_CallIds.Item(l_CallId), CallIDInfo)
			' Once a record holds 500 or more codes, the overflow is logged once and the flag is
			' stored back so later messages skip the log. All further messages for that Call-ID
			' are dropped.
			If Not (Info.Messages Is Nothing OrElse Info.Messages.Length < 500) Then
				If Not Info.MessageOverFlow Then
					modGeneral.Log("Warning -- CallID " & l_CallId & " contains a large number of messages -- data will be lost -- name=" & c_Batch.bt_Name & " file=" & c_Batch.bt_Files.CurrentFile.ExtFileName)
					Info.MessageOverFlow = True
					l_CallIds.Item(l_CallId) = Info
					Return False
				End If
				Return False
			End If
			' A new record has StartNumSec 0, so this branch needs an existing start; earlier
			' messages go to the Negative record instead of the main sequence.
			If NumSec < Info.StartNumSec Then
				If Info.Negative Is Nothing Then
					Info.Negative = New NegCallIDInfo
					' The structure must be stored back so the new Negative reference survives;
					' later calls only change that shared object.
					l_CallIds.Item(l_CallId) = Info
				End If
				Return SetNegative(Info, C, SIP, FileID, NumSec, USec, ipa, ipb)
			End If


			Info.Messages = JoinMessages(Info.Messages, C)
			' Sets the return value, but execution continues so the remaining fields are still
			' filled.
			AddType = Info.Messages.Equals(CStr(C))
			Info.LastNumSec = NumSec

			' The first non-empty value wins; under VB string comparison a Nothing field also
			' equals "".
			If Info.DN_A = "" Then Info.DN_A = SIP.FromDN
			If Info.DN_B = "" Then Info.DN_B = SIP.ToDN

			If Info.IP_A Is Nothing Then Info.IP_A = ipa
			If Info.IP_B Is Nothing Then Info.IP_B = ipb

			If Info.FromName = "" Then Info.FromName = SIP.FromName
			If Info.ToName = "" Then Info.ToName = SIP.ToName
			If Info.ContactName = "" Then Info.ContactName = SIP.ContactName
			If Info.PAssertedName = "" Then Info.PAssertedName = SIP.PAssertedName

			' On devices whose name contains "OB", an INVITE or NOTIFY seen while both stored
			' endpoints share an address replaces IP_B with ipb.
			If c_Batch.bt_Files.CurrentFile.DeviceName.Contains("OB") AndAlso ((C = cd_Invite Or C = cd_Notify) And Info.IP_A.Address.ToString = Info.IP_B.Address.ToString()) Then
				Info.IP_B = ipb
			End If

			If Info.Device = "" Then
				Info.Device = c_Batch.bt_Files.CurrentFile.DeviceName
			End If
			If Info.Contact = "" Then
				Info.Contact = SIP.Contact
			End If

			' A value of 0 means unset, so a call whose real start is 0 takes the time of its next
			' message.
			If Info.StartNumSec = 0 Then Info.StartNumSec = NumSec
			If Info.Usec = 0 Then Info.Usec = USec

			If Info.FileIds Is Nothing Then
				Info.FileIds = FileID & ","
			Else
				' FileIds is a comma-terminated list such as "3,7,". An ID already contained in
				' the list is not added again.
				If Not (InStr("," & Info.FileIds, "," & FileID & ",") > 0) Then Info.FileIds &= FileID & ","
			End If
			' Writes the changed copy back; without this the hashtable keeps the old record.
			l_CallIds.Item(l_CallId) = Info

		Catch ex As Exception
			modGeneral.Log("clsSIPCalls.AddType", ex, "")
			Return False
		End Try
	End Function

	''' <summary>
	''' Repeats AddType's field filling on Master.Negative. Master itself is a copy that is not
	''' stored back, so this relies on the NegCallIDInfo object being shared.
	''' </summary>
	Private Function SetNegative(Master As CallIDInfo, C As Char, SIP As clsSIPParse, FileID As String, NumSec As Integer, USec As Integer, ipa As IPEndPoint, ipb As IPEndPoint) As Boolean
		Dim Info As NegCallIDInfo = Master.Negative
		Info.Messages = JoinMessages(Info.Messages, C)
		Dim IsFirst As Boolean = Info.Messages.Equals(CStr(C))
		Info.LastNumSec = NumSec

		If Info.DN_A = "" Then Info.DN_A = SIP.FromDN
		If Info.DN_B = "" Then Info.DN_B = SIP.ToDN

		If Info.IP_A Is Nothing Then Info.IP_A = ipa
		If Info.IP_B Is Nothing Then Info.IP_B = ipb

		If Info.Device = "" Then Info.Device = c_Batch.bt_Files.CurrentFile.DeviceName
		If Info.Contact = "" Then Info.Contact = SIP.Contact

		If Info.StartNumSec = 0 Then Info.StartNumSec = NumSec
		If Info.Usec = 0 Then Info.Usec = USec

		If Info.FileIds Is Nothing Then
			Info.FileIds = FileID & ","
		Else
			If Not (InStr("," & Info.FileIds, "," & FileID & ",") > 0) Then Info.FileIds &= FileID & ","
		End If
		' Clears only the local reference; Master.Negative still holds the object.
		Info = Nothing
	End Function

	'Add Fixed CallID back to master list
	Private Sub FixupNegative(ByRef Info As CallIDInfo, CallID As String)
		Dim m As NegCallIDInfo = Info.Negative
		modData.lg.LogDebug("Info -- Negative Duration Call id=" & CallID & " msg=" & c_Codes.CodestoString(m.Messages) & "||" & c_Codes.CodestoString(Info.Messages))
		If Info.DN_A = "" Then Info.DN_A = m.DN_A
		If Info.DN_B = "" Then Info.DN_B = m.DN_B
		If Info.Device = "" Then Info.Device = m.Device
		If Info.Contact = "" Then Info.Contact = m.Contact

		' File IDs are appended without the duplicate check that AddType uses.
		Info.FileIds &= m.FileIds
		' Negative messages happened first, so they lead: "ab" before "cd" gives "abcd".
		Info.Messages = m.Messages & Info.Messages
		If Info.IP_A Is Nothing Then Info.IP_A = m.IP_A
		If Info.IP_B Is Nothing Then Info.IP_B = m.IP_B

		' The start time comes from the negative record because it is earlier.
		Info.StartNumSec = m.StartNumSec
		Info.Usec = m.Usec
		m = Nothing

	End Sub
	''' <summary>
	''' For each Call-ID present in both c_CallIds and c_ValidCallIds, puts the c_ValidCallIds
	''' messages in front and merges the file IDs. It then takes one off the matching configured
	''' case's count and removes the c_ValidCallIds entry.
	''' </summary>
	Public Sub CleanUp()
		Try
			If c_Clean Then Return
			c_Clean = True
			Dim CNT As Integer = 0

			' Keys are copied first because storing an item into a Hashtable while enumerating its
			' Keys invalidates the enumerator.
			Dim Fix As New List(Of String)
			For Each i1 As String In c_CallIds.Keys
				Fix.Add(i1)
			Next
			For Each i1 As String In Fix
				If c_ValidCallIds.ContainsKey(i1) Then
					Dim info1, info2 As CallIDInfo
					info1 = Nothing
					info1 = CType(c_CallIds.Item(i1), CallIDInfo)
					info2 = CType(c_ValidCallIds.Item(i1), CallIDInfo)

					info1.Messages = info2.Messages & info1.Messages
					info1.FileIds = FixFileIDs(info2.FileIds, info1.FileIds)
					c_CallIds.Item(i1) = info1
					IsCallValid(info2.Messages, -1, c_ValidCases)
					c_ValidCallIds.Remove(i1)


					CNT += 1
				End If
			Next
			modData.lg.LogDebug("Cleanup found " & CStr(c_RemovedCalls) & " valid calls and " & CStr(CNT) & " duplicated calls")
		Catch ex As Exception
			modGeneral.Log("clsSIPCalls.Cleanup", ex, "")
		End Try
	End Sub

	''' <summary>
	''' Rebuilds c_CallCases. Configured cases that have counts are copied first, then every call in
	''' c_CallIds adds 1 to its matching sequence, creating a new case from the decoded names when
	''' none matches.
	''' </summary>
	Public Sub CompressCalls()
		Dim C As ValidCase
		Dim Ncase As ValidCase
		Try
			If c_Compress Then Return
			c_Compress = True
			c_CallCases.Clear()
			For Each C In c_ValidCases
				If C.Count <> 0 Then
					' Made as a copy, so counting calls does not change the counts in
					' c_ValidCases.
					Ncase = New ValidCase
					Ncase.Count = C.Count
					Ncase.Coded = C.Coded
					Ncase.Value = C.Value
					c_CallCases.Add(Ncase)
				End If
			Next

			For Each callid As String In c_CallIds.Keys
				Dim s As Object = c_CallIds.Item(callid)
				Dim info As CallIDInfo = CType(s, CallIDInfo)
				Dim I2 As CallIDInfo = info
				If Not IsCallValid(I2.Messages, 1, c_CallCases) Then
					' The codes are turned back into names so NewCallCase can fill Value, and the
					' second IsCallValid then counts this call on the new case. If NewCallCase
					' fails, the call goes uncounted.
					NewCallCase(c_Codes.CodestoString(I2.Messages), c_CallCases, False)
					IsCallValid(I2.Messages, 1, c_CallCases)
				End If
			Next

		Catch ex As Exception
			modGeneral.Log("clsSIPCalls.CompressCalls", ex, "")
		End Try

	End Sub

	''' <summary>
	''' Writes one row per entry of c_CallCases, numbered from 1, holding the printable codes,
	''' names, count, V or NV and the disposition.
	''' </summary>
	Public Sub CallCountstoDT(ByVal dt As System.Data.DataTable)
		Dim Cnt As Integer = 1
		Dim IsValid As String
		For Each C As ValidCase In c_CallCases
			' Both sides are wrapped in commas so a sequence matches only as a whole entry: ",ab,"
			' is not found in ",xab,".
			IsValid = CStr(IIf(InStr("," & c_ValidCasesString, "," & C.Coded & ",") > 0, "V", "NV"))
			dt.Rows.Add(Cnt, c_Codes.CodestoPrintableShort(C.Coded), C.Value, C.Count, IsValid, GetDisposition(C.Coded))
			Cnt = Cnt + 1
		Next
		Return
	End Sub

	''' <summary>
	''' Options tables read c_CallIds_options; every other table reads c_CallIds.
	''' </summary>
	Private Sub DBCallstoDT(DT As DataTable)

		If DT.TableName.Equals("OptionMessages") Or DT.TableName.Equals("AuxOptionMessages") Then
			DBCallstoDT(DT, c_CallIds_options)
		Else
			DBCallstoDT(DT, c_CallIds)
		End If

	End Sub

	''' <summary>
	''' Writes one row per Call-ID after merging any Negative record. Batch options can drop
	''' star-code calls, NOTIFY or SUBSCRIBE calls and OPTIONS calls, and the device's duplicate
	''' fixer can veto call rows. A single exception stops the rest of the table.
	''' </summary>
	Private Sub DBCallstoDT(DT As DataTable, l_callidHT As Hashtable)
		Try
			Dim Cnt As Integer = 0
			Dim Options As String = CStr(c_Codes.TypetoCode("Options", False))
			Dim Device As Boolean = DT.Columns.Contains("Device")
			Dim DupFixer As clsFixCallIDDups = c_Batch.bt_Site.FixCallIDs.GetDupFixer(c_Batch.bt_CurrentDeviceType)
			For Each CallID As String In l_callidHT.Keys
				Dim Info As CallIDInfo
				Info = CType(l_callidHT.Item(CallID), CallIDInfo)
				' The merged copy is used only for this row; the hashtable entry keeps its
				' separate Negative record.
				If Not Info.Negative Is Nothing Then
					FixupNegative(Info, CallID)
				End If
				Dim s As String = Info.Messages

				' Codes beyond 128 are cut and marked with "..", and the disposition is computed
				' on this shortened sequence.
				If s.Length > 128 Then
					If s.Length > 2000 Then modGeneral.Log("Warning -- CALLID=" & CallID & " starting at " & CStr(ToDate(Info.StartNumSec, Info.Usec)) & " had large length of " & CStr(s.Length))
					s = TruncateStr(s, 128, "..")
				End If
				If Not c_Batch.Opt_Save_DNB_Star_2x Then
					' Drops calls whose DN_B is three characters starting with "*2", such as
					' "*21", unless the batch option keeps them.
					If Info.DN_B.StartsWith("*2") And Info.DN_B.Length = 3 Then
						Continue For
					End If
				End If

				Dim Disposition As String = GetDisposition(s)

				If Not c_Batch.Opt_Save_Sub_Notify Then
					If Disposition.Equals("Notify") Or Disposition.Equals("Subscribe") Then
						Continue For
					End If
				End If

				Dim ST As Date = ToDate(Info.StartNumSec, Info.Usec)
				Dim D As String = Duration(Info.StartNumSec, Info.LastNumSec, c_Batch, "dbcalls=" & CallID)
				Dim Msg As String = TruncateStr(c_Codes.CodestoString(s), 512, "..")
				Dim ShortMessage As String = TruncateStr(c_Codes.CodestoPrintableShort(s), 128, "..")
				If Not c_Batch.Opt_Save_Options Then
					' Options holds the code character for "Options"; a call whose short form
					' contains it is skipped unless the option is set.
					If ShortMessage.Contains(Options) Then
						Continue For
					End If
				End If

				If Not DT.TableName.Equals("OptionMessages") And Not DT.TableName.Equals("AuxOptionMessages") Then
					If Not DupFixer Is Nothing Then
						' Only call tables pass through the fixer, which receives the running row
						' count; a False result drops the row.
						Dim res As Boolean = DupFixer.UpdateCallID(CallID, Cnt, s, Msg, Info.FileIds, Info.StartNumSec, Info.LastNumSec, Info.Device)
						If Not res Then Continue For
					End If
				End If
				' Tables with a Device column get the device as the last value. The call table
				' also gets the four names and feeds the interval counters; the options table gets
				' neither.
				If Device Then
					DT.Rows.Add(0, CallID, ST, D, TruncateStr(RemoveLast(Info.FileIds), 128, ""), Disposition, ShortMessage, Msg, TruncateStr(Info.DN_A, 32, ".."), TruncateStr(Info.DN_B, 32, ".."), Info.IP_A.Address.ToString, Info.IP_B.Address.ToString, 0, 0, Info.Device)
				Else
					If Not DT.TableName.Equals("OptionMessages") Then
						DT.Rows.Add(0, CallID, ST, D, TruncateStr(RemoveLast(Info.FileIds), 128, ""), Disposition, ShortMessage, Msg, TruncateStr(Info.DN_A, 32, ".."), TruncateStr(Info.DN_B, 32, ".."), Info.IP_A.Address.ToString, Info.IP_B.Address.ToString, 0, 0, Info.FromName, Info.ToName, Info.ContactName, Info.PAssertedName)
						If c_Batch.bt_Interval IsNot Nothing Then
							c_Batch.bt_Interval.AddWithDispostion(ST, Disposition, s, CallID)
						End If
						If c_Batch.bt_BranchInterval IsNot Nothing Then
							c_Batch.bt_BranchInterval.AddWithDispostion(Disposition, CallID)
						End If
					Else
						DT.Rows.Add(0, CallID, ST, D, TruncateStr(RemoveLast(Info.FileIds), 128, ""), Disposition, ShortMessage, Msg, TruncateStr(Info.DN_A, 32, ".."), TruncateStr(Info.DN_B, 32, ".."), Info.IP_A.Address.ToString, Info.IP_B.Address.ToString, 0, 0)
					End If
				End If

				' Cnt counts only rows actually added, so the progress log fires at the first row
				' and every 5000 after.
				If Cnt Mod 5000 = 0 Then modData.lg.LogDebug("CallIDs to DT " & CStr(Cnt) & " Unique Dispositions " & CStr(FoundDispositions.Count))
				Cnt += 1
			Next
		Catch ex As Exception
			modGeneral.Log("clsSIPCalls.todt", ex, "")
		End Try
	End Sub

	''' <summary>
	''' Searches linearly for a case whose Coded equals the whole sequence. The first match gets
	''' Count added, and CleanUp passes -1 to undo a count.
	''' </summary>
	Private Function IsCallValid(Messages As String, Count As Integer, Lst As System.Collections.Generic.List(Of ValidCase)) As Boolean
		For Each V As ValidCase In Lst
			If V.Coded = Messages Then
				V.Count += Count
				Return True
			End If
		Next
		Return False
	End Function


	''' <summary>
	''' Identical lists are not doubled: "3," and "3," give "3,", while "3," and "4," give "3,4,".
	''' </summary>
	Private Function FixFileIDs(s1 As String, s2 As String) As String
		If s1 = s2 Then Return s1
		Return s1 & s2
	End Function

	''' <summary>
	''' Passes each standard message name, including repeats, through TypetoCode so every name has a
	''' code before any case, pattern or message is coded.
	''' </summary>
	Private Sub InitMsgTypes()
		Dim LC As String = "INVITE|100 Trying|180 Ringing|200 OK|ACK|BYE|Cancel|Options|Register|401 Unauthorized|404 Not Found|Register|Subscribe|Notify|Info|CANCEL|UPDATE|REFER|403 Forbidden|489 Bad Event|422 Session Interval Too Small|481 Call leg/transaction does not exist|503 Service Unavailable|603 Decline|181 Call Is Being Forwarded|302 Moved Temporarily|481 Call Does Not Exist|486 Busy Here|487 Request Terminated|183 Session Progress|481 Call/Transaction Does Not Exist|401 Unauthorized|489 Bad Event|422 Session Interval Too Small|503 Service Unavailable|603 Decline|606 Not Acceptable|480 Temporarily not available|400 Bad Request|501 Not Implemented|504 Gateway Time-out|504 Gateway Time-out|500 Internal Server Error|408 Request Timeout|484 Address Incomplete|PUBLISH"
		Dim MinCodes As String = "700|701|702|703|704|705|706|707|708|709|710|711|712|712|714|714|716|717|718|719|720|800|801|802|803|804|805|806|807|808|809|810|811|812|812|814|814|816|817|818|819|820"
		Dim Codes As String = ""

		For Each d As String In LC.Split("|"c)
			If d <> "" Then Codes &= CStr(c_Codes.TypetoCode(d, False))
		Next

	End Sub

	''' <summary>
	''' When more than 2000 dispositions are cached, or when forced, writes each cached entry to the
	''' CSV file in AppPath as disposition, collapsed code key and readable names, then empties the
	''' cache.
	''' </summary>
	Public Sub CleanDumpDispositions(ForceCleanDump As Boolean)
		If FoundDispositions.Count > 2000 Or ForceCleanDump Then
			Dim dic As DictionaryEntry
			Dim dictonary As IDictionaryEnumerator
			Dim logger As New clsCSVLogger(modData.AppPath & "/CallDisipostions.csv", "Disposition,Signature,Messages")
			dictonary = FoundDispositions.GetEnumerator
			While dictonary.MoveNext
				dic = CType(dictonary.Current, DictionaryEntry)
				logger.WriteValuesQuoted(New String() {dic.Value.ToString(), dic.Key.ToString(), c_Codes.CodestoString(dic.Key.ToString())})
			End While
			logger.Close()
			FoundDispositions.Clear()
		End If
	End Sub

	''' <summary>
	''' Regexp is Nothing for fixed patterns from SetPattern and set for expressions from
	''' SetDisposition; GetDisposition tries them in list order.
	''' </summary>
	Private Class Disposition
		Friend Result As String
		Friend Pattern As String
		Friend Regexp As Regex
	End Class
	Private Dispositions As Generic.List(Of Disposition)

	''' <summary>
	''' Maps a collapsed and reshaped code sequence to its disposition. Only regex matches are
	''' stored, so a result of "Unknown" is recomputed each time.
	''' </summary>
	Private FoundDispositions As Hashtable

	''' <summary>
	''' Builds the rules once per instance. Fixed patterns come first so they can strip repeated
	''' exchanges before any regex runs, and the regexes run from specific to the catch-all
	''' Incomplete, since the first match wins.
	''' </summary>
	Public Sub SetupDisposition()
		If Dispositions.Count > 0 Then Return
		modGeneral.Log("Setup Call Dispositions for " & c_Batch.bt_Name)
		For Each s As String In Split("INVITE,100 Trying,180 Ringing,200 OK,ACK,BYE,200 OK", ",")
			c_Codes.TypetoCode(s, False)
		Next

		' A call made only of Options/200 OK pairs, in either order, resolves to Options; patterns
		' with an empty result only strip their exchange.
		SetPattern("Options,200 OK", "Options")
		SetPattern("200 OK,Options", "Options")
		SetPattern("Register,401 Unauthorized", "")
		SetPattern("Register,200 OK", "")
		SetPattern("Register,404 Not Found", "")

		SetPattern("Subscribe,401 Unauthorized", "")
		SetPattern("Subscribe,200 OK", "")
		SetPattern("Notify,200 OK", "")
		SetPattern("Info,200 OK", "")
		SetPattern("INVITE,100 Trying,200 OK,ACK", "")
		SetPattern("INVITE,200 OK,ACK", "")

		' Pieces such as ".*" stay as regex text, names become codes and the commas are dropped:
		' ".*,403 Forbidden,.*" becomes ".*" plus the 403 code plus ".*".
		SetDisposition("Error 403", ".*,403 Forbidden,.*")
		SetDisposition("Error 404", ".*,404 Not Found,.*")
		SetDisposition("Error 489", ".*,489 Bad Event,.*")
		SetDisposition("Error 481", ".*,481 Call leg/transaction does not exist,.*")
		SetDisposition("Error 503", ".*,503 Service Unavailable,.*")
		SetDisposition("Error 603", ".*,603 Decline,.*")
		SetDisposition("Call Forward", ".*,181 Call Is Being Forwarded")
		SetDisposition("Call Forward", ".*,302 Moved Temporarily,.*")
		SetDisposition("Error 481", ".*,481 Call Does Not Exist,.*")

		SetDisposition("Subscribe", "^,SUBSCRIBE,.*,200 OK,.*")
		SetDisposition("Error Subscribe", "^,SUBSCRIBE,401 Unauthorized,.*")
		SetDisposition("Register", "REGISTER,.*,200 OK")
		SetDisposition("Error Register", "REGISTER,401 Unauthorized,.*")
		SetDisposition("Notify", "^,NOTIFY,.*,200 OK")
		SetDisposition("Error Notify", "NOTIFY,NOTIFY,NOTIFY,NOTIFY,NOTIFY")
		SetDisposition("Options", "(,200 OK,OPTIONS,|,OPTIONS,200 OK,)")
		SetDisposition("Busy", "INVITE,.*,486 Busy Here")
		SetDisposition("Answered", "INVITE,.*,ACK,200 OK,.*,BYE,200 OK")
		SetDisposition("Answered", "INVITE,.*,200 OK,ACK,.*,BYE,200 OK")
		SetDisposition("Answered", "INVITE,.*,200 OK,ACK,BYE,200 OK")
		SetDisposition("Answered", "INVITE,.*,200 OK,ACK,.*,487 Request Terminated")
		SetDisposition("Abandoned", "INVITE,.*,CANCEL,.*,ACK,.*")
		SetDisposition("Abandoned", "INVITE,.*,487 Request Terminated,.*,ACK")
		SetDisposition("Talking", "INVITE,.*,200 OK,ACK,.*")
		SetDisposition("Abandoned", "INVITE,.*,BYE,ACK")
		SetDisposition("Publish", "PUBLISH,200 OK")
		SetDisposition("DoNotDisturb", "INVITE,.*,480 Do Not Disturb,ACK")
		' Any sequence containing the INVITE code and not matched by an earlier rule ends here.
		SetDisposition("Incomplete", "INVITE,.*")
	End Sub

	''' <summary>
	''' Stores the concatenated codes as a plain string pattern; no regex is built.
	''' </summary>
	Private Sub SetPattern(Messages As String, Result As String)
		Dim s() As String = Messages.Split(","c)
		Dim D As Disposition = New Disposition
		For Each m As String In s
			D.Pattern &= CStr(c_Codes.TypetoCode(m, False))
		Next
		D.Result = Result
		D.Regexp = Nothing
		Dispositions.Add(D)
	End Sub

	''' <summary>
	''' First collapses each run of one code into a single code, so "aab" becomes "ab"; an empty
	''' string makes Codes(0) throw. Each fixed pattern is then removed everywhere. If nothing
	''' remains and the pattern has a result, that result is returned; otherwise one copy is kept at
	''' the front, so pattern "xy" on "xyxyz" leaves "xyz". Regexes then match anywhere in the
	''' sequence.
	''' </summary>
	Public Function GetDisposition(Codes As String) As String
		Dim Cnt As Integer = 0
		Dim SB As New Text.StringBuilder
		SB.Append(Codes(0))
		For i As Integer = 1 To Codes.Length - 1
			If Codes(i - 1) = Codes(i) Then
				Cnt += 1
			Else
				SB.Append(Codes(i))
			End If
		Next

		Codes = SB.ToString


		For Each d As Disposition In Dispositions
			With d
				If .Regexp Is Nothing Then
					Dim s As String = Codes.Replace(.Pattern, "")
					If s.Equals("") And .Result <> "" Then Return .Result
					If s.Length <> Codes.Length Then Codes = .Pattern & s
				Else
					' The cache is checked at each regex step, keyed by the reshaped sequence, so
					' a sequence seen before skips the matching.
					If FoundDispositions.Contains(Codes) Then
						Return FoundDispositions(Codes).ToString
					End If

					If .Regexp.Match(Codes).Success Then
						FoundDispositions.Add(Codes, .Result)
						modData.lg.LogDebug(.Result & " Codes=" & Codes)
						Return .Result
					End If
				End If
			End With
		Next
		Return "Unknown"
	End Function


	''' <summary>
	''' Pieces whose first character is one of ( ) | * . ^ $ are kept as regex text, and every other
	''' piece is coded. An empty piece makes Substring throw, the error is logged and no rule is
	''' added.
	''' </summary>
	Private Sub SetDisposition(Result As String, Pattern As String)
		Try
			Dim s2 As String = ""
			For Each m As String In Split(Pattern, ",")
				If InStr("()|*.^$", m.Substring(0, 1)) > 0 Then
					s2 &= m
				Else
					s2 &= CStr(c_Codes.TypetoCode(m, False))
				End If
			Next
			Dim d = New Disposition
			d.Result = Result
			d.Pattern = s2
			d.Regexp = New Regex(s2)
			Dispositions.Add(d)
		Catch ex As Exception
			modGeneral.Log("SetDisposition", ex, "")
		End Try
	End Sub

	''' <summary>
	''' Caps the sequence: after 119 codes it appends "....", and once the sequence ends with "..",
	''' further codes are ignored, so a stored sequence has at most 123 characters. When s is
	''' Nothing, the code alone is returned.
	''' </summary>
	Public Function JoinMessages(s As String, c As Char) As String
		If s Is Nothing Then Return c
		If s.EndsWith("..") Then Return s
		If s.Length > 118 Then Return s & "...."
		Return s & c
	End Function


	''' <summary>
	''' Reads the .ini file in the Config folder under the given directory and splits each line on
	''' "=". Only lines with exactly one "=" whose trimmed key is tracedatasharepath, in any case,
	''' set TracedataDir, and the last such line wins. With no file or no match, the current
	''' TracedataDir is returned unchanged.
	''' </summary>
	Public Function GetTraceDirectory(FENNOTIXConfigDir As String) As String
		Dim cf As String = FENNOTIXConfigDir & "\Config\FENNOTIX.ini"
		Dim token() As String
		If IO.File.Exists(cf) Then
			Dim lines = IO.File.ReadAllLines(cf)
			For Each line As String In lines
				token = Split(line, "=")
				If (token.Length = 2) Then
					If token(0).Trim.ToLower = "tracedatasharepath" Then
						TracedataDir = token(1).Trim()
					End If
				End If
			Next
		End If
		Return TracedataDir
	End Function

End Class
