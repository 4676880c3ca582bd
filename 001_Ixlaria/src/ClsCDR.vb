' Loads comma-separated CDR files into the CDRs table and records per-file statistics.
' GetCDRDBStruct parses the shared field list c_ctl. It builds the CDRs layout for InitTables and
' also fills c_FieldstoCopy, the column map that ReadCDRFile needs, so InitTables(dbTable.CDRs)
' must run before any file is read. CDRTask drives a batch: it stores the file list and then has
' clsDataTables.UpdateDB use SaveCDRs, which reads each file and collects per-file counts, and
' SaveCDRFiles, which turns those counts into file rows and clears the batch. Option Compare Text
' makes the = and Select Case string tests case-insensitive.
Option Compare Text

Imports System.Text

Public Class clsCDR

    ''' <summary>
    ''' Each entry has the form number,name,type[,length], where the number is the 1-based comma
    ''' position in a CDR line. A leading + marks a field that is copied into the table. Position 64
    ''' is copied twice: once as a number and once as decoded feature names.
    ''' </summary>
    Private Shared c_ctl As String = "+1,Record_Number,I|+2,Record_Type,I|+3,Start_Time,D|+4,Duration_of_Call,F|5,Switch_ID,S,16|+6,Record_ID,S,80|9,Call_Segment_Dur,I|+11,Term_Num,S,30|+12,Orig_Num,S,20|16,Call_Type,I|17,Transfer_Rate,I|+18,Attempt_Indicator,I|+19,Release_Cause,I|20,Bearer,I|23,Operator_Indicator,I|26,Originating_NOA,I|29,Route_Selection,I|30,Ingress_Signaling,I|31,Egress_Signaling,I|38,Incoming_Trunk_Sig_Type,I|39,Outgoing_Trunk_Sig_Type,I|+40,Orig_Id,I|+41,Term_Id,I|42,JIP_Source,I|43,LRN_Source,I|46,Orig_Query_Status_ID,I|47,Term_Query_Status_ID,I|+48,Answer_Time,D|+49,Release_Time,D|50,Incoming_Carrier_Connect_Time,D|51,Incoming_Carrier_Release_Time,D|52,Outgoing_Carrier_Connect_Time,D|53,Outgoing_Carrier_Release_Time,D|54,Dialing_and_Presub,I|55,Calling_Sub_Delivery,I|56,Called_Sub_Delivery,I|57,Low-Layer_Compat,I|58,High-Layer_Compat,I|59,User-to-User_Inform,I|61,IC/INC_Call_Event_Status,I|63,Service_Feature_Codes,I|+64,Per_Call_Feature,F|+64,Features,S,64|67,Orig_Codec_Used,I|68,Orig_TOS_Used,I|69,Orig_Reservation,I|70,Orig_Packets_Sent,I|71,Orig_Octets_Sent,I|72,Orig_Packets_Rcvd,I|73,Orig_Octets_Rcvd,I|74,Orig_Packets_Lost,I|75,Orig_Jitter,I|76,Orig_Delay,I|77,Term_Codec_Used,I|78,Term_TOS_Used,I|79,Term_Reservation,I|80,Term_Packets_Sent,I|81,Term_Octets_Sent,I|82,Term_Packets_Rcvd,I|83,Term_Octets_Rcvd,I|84,Term_Packets_Lost,I|85,Term_Jitter,I|86,Term_Delay,I|87,BG_Orig_MDR_Cust_ID,S,10|88,BG_Term_MDR_Cust_ID,S,10|91,BG_Orig_Facility_Type,I|92,BG_Term_Facility_Type,I|93,BG_Orig_Station_Facility_ID,S,10|94,BG_Term_Station_Facility_ID,S,10|95,BG_Call_Completion_Code,I|+99,BG_Access_Code,S,20|+101,Original_Dialed_Digits,S,30|104,Media_Type,I|105,Incoming_Phone_Context,I|108,Secure_RTP_Indicator,I|121,GCID_Node,S,10|122,GCID_Number,S,10|124,GTID_Node,S,10|125,GTID_Number,S,10|+126,Ingress_SIP_EP_Address,S,48|+127,Egress_SIP_EP_Address,S,48"
    ''' <summary>
    ''' Column map in table order, shared by all instances and filled only by GetCDRDBStruct.
    ''' </summary>
    Private Shared c_FieldstoCopy As New List(Of CDR_Fld)

    ''' <summary>
    ''' Maps each bit position to a feature name; positions that are not listed stay empty in
    ''' c_Features.
    ''' </summary>
    Private c_Feat_CTL As String = "0,ACR|1,CFBL|2,CFDA|3,CFV|4,CND Block|5,CNAM Blocking|6,CallID Suppression|7,CND to Called|8,CNAm to Called|9,OOA Delivery to CND|10,OOA Delivery to CNAM|11,CND and CNAM Delivered|12,CND and CNAM Not Delivered|13,CND and not CNAM Delivered|14,CNAM and not CND Delivered|15,Enhanced Call Forwarding|16,RCF Activated|17,RCF Used|18,Selective CF|19,Distinctive Ringing CW|20,MCT|21,SCR|22,SCA|32,Usage Sens SACR|33,Usage Sens CFV|36,Usage Sens DR CW|39,Usage Sens SCA|44,Call Transfer|46,Speed Calling|48,Toll Restriction|55,Comp on Busy Sub|56,Cmpletion on No Reply|57,Last Out Num Redial|58,Last Inc Num Redial"
    Private c_Features(60) As String
    Private c_CDRFields(130) As CDR_Fld
    ''' <summary>
    ''' Holds the rows read from each file, added by SaveCDRs in the same order as c_Files so that
    ''' SaveCDRFiles can pair the two lists by index.
    ''' </summary>
    Private c_FilesCnt As New List(Of Integer)
    Private c_Files() As String
    Private c_StartFileIDX As Integer = 0
    Private c_CDRInterval As clsCDRInterval
    ''' <summary>
    ''' The values of a record's Record_Type field (its second) that ReadCDRFile keeps.
    ''' </summary>
    Private Enum Records
        Origination = 0
        Termination = 1
    End Enum

    Friend Sub New(ByVal DB As DataBase)

        ' Blanks every slot first, so an unlisted bit position holds an empty name rather than
        ' Nothing.
        For I As Integer = 0 To c_Features.Length - 1
            c_Features(I) = ""
        Next
        Dim s() As String
        For Each s1 As String In c_Feat_CTL.Split("|")
            s = s1.Split(",")
            ' s(0) is converted implicitly to the index, so "4,CND Block" fills slot 4.
            c_Features(s(0)) = s(1)

        Next
        c_CDRInterval = New clsCDRInterval(DB)
    End Sub
    ''' <summary>
    ''' For example, "+12,Orig_Num,S,20" becomes "Orig_Num,S,20" in the layout and a field with Num
    ''' 11, Type S and Len 20. An entry whose number is not numeric aborts with an empty layout.
    ''' </summary>
    Private Shared Function GetCDRDBStruct() As String
        Dim s() As String = c_ctl.Split("|")
        Dim sb As New StringBuilder
        Dim s1() As String
        Dim Field As New CDR_Fld
        ' Idx comes first; because its type is A, ReadCDRFile writes it as "0".
        sb.Append("Idx,A|")
        Field.Num = 0
        Field.Type = "A"
        Field.Name = "Idx"
        c_FieldstoCopy.Add(Field)
        For Each Str As String In s

            s1 = Str.Split(",")
            If Not IsNumeric(s1(0)) Then Return ""
            If s1(0).StartsWith("+") Then
                ' Split with a limit of 2 drops only the leading number and keeps the rest of the
                ' entry as written.
                sb.Append((Split(Str, ",", 2)(1) & "|"))
                Field = New CDR_Fld

                If s1(2) = "S" Then
                    Field.Len = CInt(s1(3))
                Else
                    Field.Len = 0
                End If
                Field.Name = s1(1)
                Field.Num = CInt(s1(0)) - 1
                Field.Type = s1(2)
                c_FieldstoCopy.Add(Field)

            End If
        Next

        ' File_Idx closes the layout. Its field has type N, so ReadCDRFile fills it with the file
        ' index instead of reading the line.
        sb.Append("File_Idx,I|")
        ' Field is a Structure, so changing it here leaves the copy already added to the list
        ' unchanged.
        Field.Num = 0
        Field.Type = "N"
        Field.Name = "File"
        c_FieldstoCopy.Add(Field)

        sb.Remove(sb.Length - 1, 1)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Only the CDRs layout comes from c_ctl; the other layouts are written inline. Any other table
    ''' type returns the default False.
    ''' </summary>
    Public Shared Function InitTables(ByVal Type As dbTable) As Boolean
        Select Case Type
            Case dbTable.CDRs
                Return DataTables.Add("CDRs", GetCDRDBStruct(), "Idx|" &
            "Answer_Time|" &
            "Release_Time|" &
            "Ingress_SIP_EP_Address|" &
            "Egress_SIP_EP_Address", "Start_Time", Agging.Normal, True)
            Case dbTable.CDREndPoints
                Return DataTables.Add("CDREndPoints", "Idx,A|" &
            "FQDN,S,128|" &
            "External,I|" &
            "Description,S,128|" &
            "GeoCoordinate,S,128", "Idx", "", Agging.None, True)
            Case dbTable.CDRReports
                Return DataTables.Add("CDRReports", "Idx,A|" &
            "EndPoint,I|" &
            "ReportIDX,I|" &
            "Description,S,128", "Idx", "", Agging.None, True)
            Case dbTable.CDRReportDescription
                Return DataTables.Add("CDRReportDescription", "Idx,I|" &
            "Description,S,128", "Idx", "", Agging.None, True)
            Case dbTable.CDRInterval
                Return DataTables.Add("CDRInterval", "Idx,A|" &
 "Interval_Date,D|" &
 "Report_Idx,I|" &
 "Attempts,I|" &
 "ActiveCalls,I|" &
 "MaxActiveCalls,I", "Idx", "Interval_Date", Agging.Normal, True)
        End Select

    End Function

    ''' <summary>
    ''' When FirstTime is set, each of CDREndPoints, CDRReports and CDRReportDescription is seeded
    ''' from its CSV under AppPath, but only if that table is empty.
    ''' </summary>
    Friend Function CDRTask(ByVal DB As DataBase, ByVal Files() As String, ByVal StartIndex As Integer, ByVal FirstTime As Boolean, Optional ByVal DBName As String = Nothing) As Integer
        c_Files = Files
        c_StartFileIDX = StartIndex
        If FirstTime Then
            If DB.Count(dbTable.CDREndPoints.ToString) = 0 Then
                DB.DTtoDB(CSVtoDT(AppPath & "CDR_EP.csv", DataTables.InitDT(dbTable.CDREndPoints)))
            End If
            If DB.Count(dbTable.CDRReports.ToString) = 0 Then
                DB.DTtoDB(CSVtoDT(AppPath & "CDR_Report.csv", DataTables.InitDT(dbTable.CDRReports)))
            End If
            If DB.Count(dbTable.CDRReportDescription.ToString) = 0 Then
                DB.DTtoDB(CSVtoDT(AppPath & "CDR_ReportDescription.csv", DataTables.InitDT(dbTable.CDRReportDescription)))
            End If
        End If

        ' CDRs must be updated before CDRFiles, because SaveCDRFiles reads the c_FilesCnt that
        ' SaveCDRs fills and then clears it.
        Dim Cnt As Integer = clsDataTables.UpdateDB(dbTable.CDRs, DB, AddressOf SaveCDRs)
        clsDataTables.UpdateDB(dbTable.CDRFiles, DB, AddressOf SaveCDRFiles)

        ' Without DBName, the part of DB.DBName before the first underscore is used, so "east_cdr"
        ' gives "east".
        If Files.Count > 0 Then ARtoFileAgent(Files, If(DBName, Split(DB.DBName, "_")(0)), DevType.CDR, "Processed")
        Return Cnt
    End Function

    ''' <summary>
    ''' Each file gets the next index after the start index: StartIndex 10 with three files gives
    ''' 11, 12 and 13, and c_StartFileIDX keeps 13.
    ''' </summary>
    Public Sub SaveCDRs(ByVal dt As DataTable)
        Dim I As Integer
        For Each s As String In c_Files
            c_StartFileIDX += 1
            I = ReadCDRFile(s, dt, c_StartFileIDX)
            c_FilesCnt.Add(I)
        Next
        c_CDRInterval.AddCDRs(dt)
    End Sub

    Public Sub SaveCDRFiles(ByVal dt As DataTable)

        Dim LastIdx As Integer = 0
        Dim Idx As Integer
        Try
            For I As Integer = 0 To c_Files.Length - 1
                Dim fn As String = c_Files(I)
                If fn.ToLower.EndsWith(".bf") Then
                    Try
                        ' Takes the six characters before ".bf", so "CDR000042.bf" gives 42. A
                        ' name that is too short or not numeric gives 0.
                        Idx = CInt(fn.Substring(fn.Length - 9, 6))
                    Catch
                        Idx = 0
                    End Try
                    ' For the first file, LastIdx is set so that its gap works out to 0.
                    If LastIdx = 0 Then
                        LastIdx = Idx - 1
                    End If
                    ' The last value counts the sequence numbers skipped since the previous .bf
                    ' file: 42 followed by 45 gives |45 - 42 - 1| = 2.
                    dt.Rows.Add(0, fn, GetCDRFileTime(fn), c_FilesCnt.Item(I), Math.Abs(Idx - LastIdx - 1))
                    LastIdx = Idx
                End If

            Next
            ' Empties the batch state so the next CDRTask starts fresh.
            c_Files = InitArray(Of String)()
            c_FilesCnt.Clear()
        Catch ex As Exception
            Log("SaceCDRFiels", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the number of lines whose Record_Type is 0 or 1, even though only type 0 rows are
    ''' added to dt. A name without .bf is logged once and yields 0.
    ''' </summary>
    Public Function ReadCDRFile(ByVal fn As String, ByVal dt As DataTable, ByVal FileIdx As Integer) As Integer
        If Not fn.ToLower.EndsWith(".bf") Then
            lg.LogOnce("Warning -- Invalid CDR File found file=" & fn)
            Return 0
        End If

        Dim As1() As String
        As1 = IO.File.ReadAllLines(fn)
        Dim Cnt As Integer = 0
        Dim RowCnt As Integer
        Dim iRecord As Integer = dt.Columns("Record_Type").Ordinal
        Try
            ' The first eight lines and the last two are never parsed.
            For I As Integer = 8 To As1.Length - 3
                ' A line that fails is logged and skipped, and the rest of the file still runs.
                Try
                Dim s1() As String = As1(I).Split(",")
                Dim ID As Integer = CInt(s1(1))
                If ID = Records.Origination Or ID = Records.Termination Then
                    Dim Row(c_FieldstoCopy.Count - 1) As String
                    For IDX As Integer = 0 To c_FieldstoCopy.Count - 1
                        Dim Fld As CDR_Fld = c_FieldstoCopy.Item(IDX)
                        Dim ss As String = s1(Fld.Num)
                        If Fld.Name.Equals("Features") Then
                            ' Features holds a bit mask, which is replaced by the feature names
                            ' that GetFeatures finds.
                            ss = GetFeatures(CLng(ss))
                        End If
                        If Fld.Name.Equals("Duration_of_Call") Then
                            ' The raw value is divided by ten before the type F handling, so 125
                            ' becomes 12.5.
                            ss = CStr(CInt(ss) / 10)
                        End If
                        Select Case Fld.Type
                            Case "A"
                                Row(IDX) = "0"
                            Case "D"
                                Row(IDX) = GetCDRDBTime(ss)
                            Case "S"
                                Row(IDX) = TruncateStr(ss, Fld.Len, "..")
                            Case "F"
                                Row(IDX) = CDbl(ss).ToString
                            Case "I"
                                ' Non-numeric integer fields, including empty ones, are stored as
                                ' "0".
                                If IsNumeric(ss) Then
                                    Row(IDX) = ss
                                Else
                                    Row(IDX) = "0"
                                End If
                            Case "N"
                                Row(IDX) = FileIdx.ToString
                            Case Else
                                Log("Found Unhandled Type=" & Fld.Type & " name=" & Fld.Name)
                        End Select
                    Next
                    ' iRecord is the ordinal of Record_Type in dt, which matches its Row position
                    ' only while the table's columns follow the order of c_FieldstoCopy.
                    If CInt(Row(iRecord)) = 0 Then
                        dt.Rows.Add(Row)
                    End If
                    Cnt += 1
                End If
                Catch ex As Exception
                    Log("ReadCDR", ex, "")
                End Try
            Next
            RowCnt = Cnt
        Catch ex As Exception
            Log("ReadCDR", ex, "")
            RowCnt = Cnt
        End Try
        Return RowCnt
    End Function

    Public Function GetCDRDBTime(ByVal s As String) As String
        ' An empty field gives Nothing instead of a formatted time.
        If s.Length = 0 Then Return Nothing
        Return Format(GetCDRDate(s), "yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' Bit doubles with each c_Features slot, so slot n tests 2^n. Each matched bit is cleared, and
    ''' the loop stops once no bits remain. For example, 5 sets bits 0 and 2 and builds "ACR,CFDA,"
    ''' before RemoveLast. A set bit at an unnamed slot adds an empty name.
    ''' </summary>
    Public Function GetFeatures(ByVal l As Long) As String
        Dim s As String = ""
        Dim Bit As Long = 1
        If l = 0 Then Return ""
        For Each s1 As String In c_Features
            If (Bit And l) > 0 Then
                s += s1 & ","
                l -= Bit

            End If
            Bit *= 2
            If l = 0 Then Exit For
        Next
        Return RemoveLast(s, 1)
    End Function

    Public Structure CDR_Fld
        Public Name As String
        Public Type As String
        Public Len As Integer
        Public Num As Integer

    End Structure
End Class
