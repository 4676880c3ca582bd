' Decodes RTT capture files into one CSV, RTTDump.csv, with one row per decoded record.
' DumpRTTFiles builds the options, batch, file list, reader and event store, and registers an
' OP_RTT task plus CSTA and SIP tasks with the reader. It then lets the reader walk the files, and
' the reader calls back RTTDecoder, CSTADump or SIPDump for matching records. Each callback reads
' the current record's buffer, offsets and timestamp from c_Reader and appends to the shared
' c_CSV, which is closed only after ProcessRTTFiles returns.
Option Compare Text
Option Explicit On
Option Strict On
Public Class clsDumpRTTFile
    Private c_Batch As clsBatch
    Private c_Reader As clsRTTReader
    Private c_Files As clsFiles
    Private c_Options As clsOptions
    Private c_MsgType As Integer
    ''' <summary>
    ''' Created along with the instance, so the CSV file is opened before DumpRTTFiles runs; all
    ''' three callbacks write to it.
    ''' </summary>
    Private c_CSV As New clsCSVLogger(AppPath & "RTTDump.csv", "Time,Usec,Owner,MSGType,Process,Message,User Header")
    Private c_CSTA As clsCSTATask
    Private c_SIP As clsSIPTask
    Private b_Sip As Byte() = StrToByte("SIP/2.0")
    ''' <summary>
    ''' Set by the first RTTDecoder call, so the header row holding the major version and first file
    ''' name is written only once per instance.
    ''' </summary>
    Private c_WrotePatch As Boolean = False
    Private c_ComType As Integer = 0
    Private c_MsgDir As MessageDirection

    Sub DumpRTTFiles(ByVal Files() As String)
        c_Options = New clsOptions("Combo,Profile,Site,Default|Space,,|Text,IP,IP Address DB|Text,UserName,User Name|Text,Password,Password|Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|TextBrowse,DataDIR,8K RTT Dir|TextBrowse,AuxRGDirectory,RG's CAP Dir|TextBrowse,AuxPhoneDirectory,Phone's CAP Dir|TextBrowse,OSSDirectory,SBC Dir|TextBrowse,OBDirectory,Open Branch Dir|TextBrowse,CDRDirectory,CDR Dir|Text,SIPRegExp,SIP Log SIP Msgs Matching|Text,DBConfigPath,SQLite DB Path|Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|Number,DaysinRear,Days in Rear,10|Number,FilesEachCycle,Files Each Cycle,200|Number,CleanDaysinRear,Clean Days in Rear,10|Number,MinNumberofFiles,Min Number of Files,1|Check,MakeCapandEventFiles,,Make CAP and Event File|Check,AgeRTTFiles,,Age RTT Files|Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|Check,Opt_Save_Info_Messages,,Save Info Messages,1|Check,Opt_Save_Options,,Save Options Messages,1|Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|Number,DBPartition,Database Mode,0|Number,VacuumDataBase,Vacuum Database,0|Number,LegacyMode,Legacy Mode,0|Number,RAMDriveUsage,Use RAM Drive,0|Number,Opt_BelvabexTest,Options - Testing,0", "Batch Options", "Batch", False, False)

        c_Batch = New clsBatch(c_Options, AppPath)
        c_Files = New clsFiles(c_Batch)
        c_Files.AddFiles(Files, FileType.RTT, 0)
        c_Batch.bt_Files = c_Files
        c_Reader = New clsRTTReader(c_Batch)
        c_Batch.bt_Events = New clsEvents(c_Batch)
        ' Must come after the reader is built, since AddTask appends to c_Reader.c_Tasks.
        AddTask("OP_RTT", AddressOf RTTDecoder)
        Dim Cnt As Integer = 0

        c_CSTA = New clsCSTATask(c_Reader, AddressOf CSTADump)
        c_SIP = New clsSIPTask(c_Reader, AddressOf SIPDump)
        ' The CSV is closed only after this returns, so rows from every callback are written
        ' first.
        c_Reader.ProcessRTTFiles(c_Files, Cnt)
        c_CSV.Close()

    End Sub
    ''' <summary>
    ''' Registers a task matched on the byte form of FindStr, with DumpHit as the hit check and
    ''' Decoder run for each matching record.
    ''' </summary>
    Private Sub AddTask(ByVal FindStr As String, ByVal Decoder As clsRTTReader.d_Task)
        Dim T As New clsRTTReader.clsTask
        T.TaskStr = StrToByte(FindStr)
        T.TaskName = FindStr
        T.Hit = AddressOf DumpHit
        T.Task = Decoder
        T.Active = True
        c_Reader.c_Tasks.Add(T)

    End Sub
    ''' <summary>
    ''' Returns True unconditionally, so this hit check never filters out a matched record.
    ''' </summary>
    Private Function DumpHit() As Boolean
        'Dump all the messages that match the task

        Return True
    End Function
    Private Sub RTTDecoder()
        'Dump the info to a CSV file
        Dim str As String = ""
        Dim Owner As String = ""
        Dim UserLen As Integer
        Dim Start As Integer
        Dim Dump As String = ""
        Dim Old As Boolean
        Dim ver As String
        With c_Reader
            Try
                If Not c_WrotePatch Then
                    ver = c_Reader.c_8KMajorVersion.ToString

                    c_CSV.WriteValues(Format(Now, "MM-dd HH:mm:ss"), "0", "", ver, c_Files.FirstFile.IntFileName)

                    c_WrotePatch = True
                End If
                ' The message type is read 56 bytes past the record start and the com type at the
                ' start of user data; together with the version they set the fixed header length
                ' below.
                c_MsgType = ArtoHs(.c_ar, .c_Start + 56)
                c_ComType = ArtoHs(.c_ar, .c_UserStart)
                ' Example: version below 3.99, message type 300, com type 5203 gives Start 16 and
                ' UserLen 116; version 4 with com type 5206 gives Start 24 and UserLen 100;
                ' version 4 with any other com type keeps 148.
                If .c_8KMajorVersion < 3.99 Then
                    Start = 16
                    UserLen = .c_UserLength
                    Old = True
                    If c_MsgType >= 256 Then
                        If c_ComType = 5203 Then
                            UserLen = 116 : c_MsgDir = Ixlaria.MessageDirection.Send
                        End If
                        If c_ComType = 5206 Then
                            UserLen = 108 : c_MsgDir = Ixlaria.MessageDirection.Recv
                        End If
                    Else
                        UserLen = 8
                    End If
                Else
                    Start = 24 : UserLen = 148
                    Old = False
                    If c_ComType = 5203 Then
                        UserLen = 108 : c_MsgDir = Ixlaria.MessageDirection.Send
                    End If
                    If c_ComType = 5206 Then
                        UserLen = 100 : c_MsgDir = Ixlaria.MessageDirection.Recv
                    End If
                End If
                ' Types above 257, and records shorter than the expected header, get their whole
                ' user area dumped with Process set to Ignore and are not parsed further.
                If c_MsgType > 257 Or .c_UserLength < UserLen Then
                    Dump = CleanCSV(DumpAr(.c_ar, .c_UserStart, .c_UserLength, True), False, False)
                    c_CSV.WriteValues(Format(ToDate(.c_NumSec), "MM-dd HH:mm:ss"), .c_uSec.ToString, .c_Task.TaskName, CType(c_MsgType, HandleCode).ToString, "Ignore", "", Dump)
                    Return
                End If
                If c_MsgType >= 256 Then
                    Owner = BytetoNullStr(.c_ar, .c_UserStart + Start, 16)
                    ' Example: header 116, user length 200; if bytes 116 and 117 are both zero the
                    ' header grows to 120, the remaining 80 bytes become the Message text, and the
                    ' first 120 go to the dump column.
                    If Not UserLen = .c_UserLength Then
                        If .c_ar(.c_UserStart + UserLen) = 0 And .c_ar(.c_UserStart + UserLen + 1) = 0 Then
                            UserLen += 4
                        End If
                        str = CleanCSV(BytetoStr(.c_ar, .c_UserStart + UserLen, .c_UserLength - UserLen), True, False)
                    End If
                    Dump = CleanCSV(DumpAr(.c_ar, .c_UserStart, UserLen, True), True, True)
                Else
                    str = CleanCSV(BytetoStr(.c_ar, .c_UserStart + UserLen, .c_UserLength - UserLen), True, False)
                    Dump = CleanCSV(DumpAr(.c_ar, .c_UserStart, UserLen, True), True, True)
                End If
                c_CSV.WriteValues(Format(ToDate(.c_NumSec), "MM-dd HH:mm:ss"), .c_uSec.ToString, .c_Task.TaskName, CType(c_MsgType, HandleCode).ToString, Owner, str, Dump)
            Catch ex As Exception
                ' A decoding error is logged with the record time and does not leave RTTDecoder,
                ' so that record simply gets no row.
                Log("clsDumpRTTFile.RTTDecoder", ex, "Date=" & Format(ToDate(.c_NumSec), "MM-dd HH:mm:ss") & "-" & .c_uSec.ToString)
            End Try
        End With
    End Sub
    ''' <summary>
    ''' An empty message writes nothing; a message starting with 0 is tagged as QSig in Owner, and
    ''' the task name lands in the Process column.
    ''' </summary>
    Private Sub SIPDump()
        Dim Msg As String
        Dim Owner As String = ""
        With c_Reader
            Msg = c_SIP.GetMSG
            If Msg.Equals("") Then Return
            Owner = "SIP SM"
            If Msg.StartsWith("0") Then Owner = "SIP SM QSig"

            c_CSV.WriteValues(Format(ToDate(.c_NumSec), "MM-dd HH:mm:ss"), .c_uSec.ToString, Owner, "", .c_Task.TaskName, CleanCSV(Msg, True, False))
        End With
    End Sub
    ''' <summary>
    ''' Writes the CSTA task's message under a fixed CSTA SM owner; unlike SIPDump, it writes a row
    ''' even when the message is empty.
    ''' </summary>
    Private Sub CSTADump()
        With c_Reader
            c_CSV.WriteValues(Format(ToDate(.c_NumSec), "MM-dd HH:mm:ss"), .c_uSec.ToString, "CSTA SM", "", .c_Task.TaskName, CleanCSV(c_CSTA.GetMSG, True, True))
        End With
    End Sub

End Class
