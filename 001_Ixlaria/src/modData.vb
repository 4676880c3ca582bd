' Holds the program-wide settings, shared objects and enumerations that the rest of the code
' reads. It also has a few helpers that turn enum values into table names, file masks, SQL filters
' and log text. Module fields are initialized in textual order when the module is first used, so
' IP8K and the IP endpoints rely on IP8 being declared above them, and SIPMsgs is built from the
' SIPMethod names by SIPMSGTypes. isSIP tests raw packet bytes against SIPMsgs, and GetHighDate
' and GetLowDate query a files table chosen by device type, falling back to a fixed date on any
' failure. Option Compare Text makes VB string operators case-insensitive here, but
' String.Contains, used by isSIP, still compares exactly.
Option Compare Text
Imports Microsoft.VisualBasic.Devices
Imports System.Net

Public Module modData
    ''' <summary>
    ''' Option layouts packed in one string: entries are split by "|" and fields by ",". The first
    ''' field is a control kind (Combo, Space, Text, TextBrowse, Number, Check), the second a key
    ''' and the third a label. Number entries add a default, Combo entries list their choices, and
    ''' Check entries put their caption in the fourth field with an optional default after it.
    ''' </summary>
    Public Const Site_Options As String = "Combo,Profile,Site,Default|Space,,|Text,IP,IP Address DB|Text,UserName,User Name|Text,Password,Password|Text,DBName,Data Base Name|Combo,DBType,Data Base Type,MYSQL,SQLite|TextBrowse,DataDIR,8K RTT Dir|TextBrowse,AuxRGDirectory,RG's CAP Dir|TextBrowse,AuxPhoneDirectory,Phone's CAP Dir|TextBrowse,OSSDirectory,SBC Dir|TextBrowse,OBDirectory,Open Branch Dir|TextBrowse,CDRDirectory,CDR Dir|Text,SIPRegExp,SIP Log SIP Msgs Matching|Text,DBConfigPath,SQLite DB Path|Text,Opt_Dump_Register_Regexp,RegExp for SIP Registers|Text,Opt_Dump_SIP_Regexp,RegExp for SIP Messages|Number,DaysinRear,Days in Rear,10|Number,FilesEachCycle,Files Each Cycle,200|Number,CleanDaysinRear,Clean Days in Rear,10|Number,MinNumberofFiles,Min Number of Files,1|Check,MakeCapandEventFiles,,Make CAP and Event File|Check,AgeRTTFiles,,Age RTT Files|Check,DoPerformanceCollection,,Enable V5+ Performance Collection,0|Check,enablePerformanceThreshold,,Perf Values Based upon Thresholds,1|Check,Opt_Save_Info_Messages,,Save Info Messages,1|Check,Opt_Save_Options,,Save Options Messages,1|Check,SubNotifytoDB,,Save Subscribe - Notify in DB,1|Check,Opt_Save_DNB_Star_2x,,Save DNB's with *2x,1|Check,Opt_Show_Phone_Codecs,,Save Phone Codecs in Log,0|Check,Opt_Slow_Cleanup,,Do a Slow Cleanup of the DataBase,0|Number,DBPartition,Database Mode,0|Number,VacuumDataBase,Vacuum Database,0|Number,LegacyMode,Legacy Mode,0|Number,RAMDriveUsage,Use RAM Drive,0|Number,Opt_BelvabexTest,Options - Testing,0"
    ''' <summary>
    ''' Uses the same entry and field layout as Site_Options.
    ''' </summary>
    Public Const Master_Options As String = "TextBrowse,MasterDir,Master Directory|Check,DebugMode,,Debug Mode - Use with caution!"

    ''' <summary>
    ''' Lists six of the seven DevType values; SIPContext is the one left out.
    ''' </summary>
    Public DeviceList As New List(Of DevType)(New DevType() {DevType.H8K, DevType.RG, DevType.PH, DevType.OSB, DevType.OSS, DevType.CDR})
    Public MasterMode As ProgramMode = ProgramMode.UserMode
    Public DisplayMode As UserMode = UserMode.SuperUser

    Public Const Opt_All_Calls As Boolean = True   'Can still add Calls for Calls not in the database.
    Public Const Opt_Fill_Gaps_Summary As Boolean = True  'Perform Fill Gap Tasks with Summary Information.
    Public Const Opt_Check_Sequence_Numbers_in_RTT_File As Boolean = True
    Public Const Opt_ReadThenDeCompress As Boolean = False 'If batch files arrive in -gz format Read them in and then Decompress

    Public Const Opt_Add_CSTA_to_CAP As Boolean = True  'Adds CSTA Events to the CAP File
    Public Const Opt_Partial_File As Boolean = False    'Partial File, start reading file after stopreason and process.
    Public Const Opt_Compress_CAP_and_Event_Files As Boolean = True
    Public Const Opt_Debug_OP_RTT As Boolean = False    'Should we show the OP_RTT File BYTE[] values?
    Public Const Opt_Ignore_Internal_Message As Boolean = True
    Public Const Opt_Show_Events As Boolean = False
    Public Const Opt_FastIndexing As Boolean = False    'This index function will not call Replaces and track timming of events.Just clean it up
    Public Const Opt_Max_Events_Per_Batch As Int32 = 100000 'Max Events that will be read in for 1 batch
    Public Const Opt_Sip_Sig_Contains_CAP As Boolean = True     'SIP sig contains the original CAP at the end of the file.
    Public Const Opt_ReadNextCapFileinThread As Boolean = False
    Public Const Opt_Do_MimeMerge As Boolean = False    'Merge Multiple Mime blocks in a single SIP packet together.
    ''' <summary>
    ''' IntPtr is 8 bytes only in a 64-bit process, so this is True there and False in a 32-bit one.
    ''' </summary>
    Public Running64bitMode As Boolean = (IntPtr.Size = 8)
    Public DirSep As Char = System.IO.Path.DirectorySeparatorChar
    Public Const Meg_Int As Int32 = 1000000      'A 1 megabyte number
    ''' <summary>
    ''' The Int64 copy keeps large products out of Int32 range: 3000 * Meg_Int would need
    ''' 3,000,000,000, which overflows Int32's 2,147,483,647, while 3000 * Meg_Long does not.
    ''' </summary>
    Public Const Meg_Long As Int64 = 1000000     'A 1 megabyte number
    Public Const Opt_Write_Ahead_Logging As Boolean = True 'Sqlite = allow reads during writing
    Public Const Opt_Temp_SpeedUp As Boolean = True
    Public P_DST_Adjust As Int32 = 0            'In BusinessHours Calculations used to Adjust for Daylight Savings
    Public Opt_Time_Gap_MS As Int32 = 0         'Opt_All_Calls Setting does not allow deltaTime gap over this time to pass from the Last Index
    Public DataTables As clsDataTables
    Public Sites As New clsSites
    Public MasterOptions As clsOptions
    Public Tabs As clsTabs
    ''' <summary>
    ''' Always ends with the directory separator, so file names can be appended directly.
    ''' </summary>
    Public AppPath As String = My.Application.Info.DirectoryPath & DirSep
    Public AppName As String = System.IO.Path.GetFileNameWithoutExtension(System.Windows.Forms.Application.ExecutablePath)
    Public lg As clsLogger 'Log File for every instance of Ixlaria.
    Public RAMOption As Boolean = False
    Public RAMDriveID As String = ""        'Listing of Dive assigned to the RAMDisk
    Public RapidStat As clsRapidStat
    ''' <summary>
    ''' The mask values are distinct powers of two, so they can be combined with Or in one Integer
    ''' and each tested on its own with And.
    ''' </summary>
    Public Const OPT_Mask_DoNotMoveFiles As Integer = 1
    Public Const OPT_Mask_BackWard As Integer = 2
    Public Const OPT_Mask_DumpDialPatterns As Integer = 8
    Public ComputerInfo As New ComputerInfo
    Public BoolVacuum As Boolean = True
    Public DbVacuumInProgress As Boolean = False
    Public Enum EventType      'What sort of calls are these
        SIP
        CSTA
        Q931
        QSIG
        MGCP
        SIPWarningResp
        Ignore
    End Enum

#Region " IP Address for SIP Contexts "
    ''' <summary>
    ''' IP8K and the four endpoints below are all built from this string during module
    ''' initialization; IPAddress.Parse throws on a malformed value, which would make the whole
    ''' module fail to initialize.
    ''' </summary>
    Public IP8 As String = "8.0.0.0"
    Public IP8K As String = IP8 & ":5060"
    Public IP8KEP As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(IP8), 5060)
    Public IPNullEP As New System.Net.IPEndPoint(System.Net.IPAddress.Parse("0.0.0.0"), 0)
    Public IPCSTA As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(IP8), 1040)
    Public IPMGCPS As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(IP8), 2727)
    Public IPMGCPR As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(IP8), 2427)
#End Region

#Region "SIP Message Types"
    ''' <summary>
    ''' Every SIPMethod name, each followed by "|", e.g. "Unknown|Status|INVITE|...|PUBLISH|",
    ''' computed once at module start.
    ''' </summary>
    Public SIPTypes As String = SIPMSGTypes()
    ''' <summary>
    ''' These four Char fields get no value here, so they hold Chr(0) until something assigns them.
    ''' </summary>
    Public cd_Subscribe As Char
    Public cd_Notify As Char
    Public cd_Register As Char
    Public cd_Invite As Char

    ''' <summary>
    ''' The leading "|", together with the trailing "|" that SIPMSGTypes adds, lets isSIP search for
    ''' "|TOKEN|" so that only whole names match: "|INVITE|" is found but "|INV|" is not. "SIP/2.0"
    ''' is included so that response status lines also count.
    ''' </summary>
    Public SIPMsgs As String = "|SIP/2.0|" & SIPMSGTypes()

    ''' <summary>
    ''' The member names, not their values, feed SIPMsgs, so renaming or adding a member changes
    ''' which first words isSIP recognizes; Unknown and Status are matched as well.
    ''' </summary>
    Public Enum SIPMethod As Integer
        Unknown = 0
        Status          'SIP200 Response Codes
        INVITE
        SUBSCRIBE
        OPTIONS
        NOTIFY
        REFER
        CANCEL
        INFO
        ACK
        BYE
        REGISTER
        UPDATE
        PUBLISH
    End Enum

    ''' <summary>
    ''' Walks the names in declaration order and appends each followed by "|", so a non-empty result
    ''' always ends in "|".
    ''' </summary>
    Public Function SIPMSGTypes() As String
        Dim s As String = ""
        Dim ss As String
        For Each ss In [Enum].GetNames(GetType(SIPMethod))
            s &= ss & "|"
        Next
        Return s
    End Function

    ''' <summary>
    ''' Takes the first space-delimited token in ar(Start) to ar(Start+Length-1) and reports whether
    ''' it is a SIP method name or "SIP/2.0". Example: for the bytes "INVITE sip:..." at Start, the
    ''' space is 6 bytes in, the token becomes "|INVITE|", and SIPMsgs contains it, so the result is
    ''' True. Contains is ordinal, so "invite" gives False despite Option Compare Text.
    ''' </summary>
    Public Function isSIP(ar As Byte(), Start As Integer, Length As Integer) As Boolean
        Try
            ' IndexOf searches only Length bytes from Start; an out-of-range Start or Length
            ' throws and ends in the Catch, which returns False.
            Dim i As Integer = Array.IndexOf(ar, CByte(&H20), Start, Length)
            ' No space in the range, or a space as the very first byte, means there is no token to
            ' test.
            If i < 0 Or i = Start Then Return False
            Dim s As String = "|" & BytetoStr(ar, Start, i - Start) & "|"
            If SIPMsgs.Contains(s) Then Return True Else Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Table names are the enum member names, e.g. dbTable.CallID gives "CallID", so renaming a
    ''' dbTable member renames the table that GetFilesDBName and its callers use.
    ''' </summary>
    Public Function TN(Table As dbTable) As String
        Return Table.ToString
    End Function

#End Region

#Region "Interfaces"
    Public Enum HandleCode
        RTT_In = 256
        RTT_Out = 257
        CSTA_In = 15
        CSTA_Out = 16
        SIP_In = 7
        SIP_Out = 8
        MGCP_In = 1
        MGCP_Out = 2
        SIP_Trace = -1
        MGCP_Trace = -2
        CSTA_Trace = -3
        UCE_Mapping = 65535
    End Enum
#End Region
    Public Enum RapidStatTables
        Status          'Table Containing Program Information
        DB_Table
        Options
        Program_Status  'Program Status
    End Enum

    Public Enum FileType        'What sort of batch file is this?
        CAP
        RTT
        SIPContext
        CDR
        CSTAContext
    End Enum

    Public Enum Agging
        None
        Normal
        Month
        SignalTable

    End Enum
    Public Enum ViewType
        CallData
        PerfData
        Registrations
    End Enum

    ''' <summary>
    ''' Reordering these members shifts their integer values but not the names that TN returns.
    ''' </summary>
    Public Enum dbTable
        Calls       'MainCalls
        CallAssociations
        CallID
        OptionMessages
        SIPSig      'This table contains the SIP Sigaling
        EndPoints   'This table contains each Calls Endpoints
        PerfData
        Q931Calls
        AuxFiles           'The Files for the AuxCalls
        AuxCallAssociations
        AuxCallID
        AuxOptionMessages
        AuxQ931Calls
        CDRs
        CDRFiles
        CDREndPoints
        CDRReports
        CDRReportDescription
        CDRInterval
        Q931Sig
        Files
        CSTAEvents        'This table contains the CSTASignaling
        Contexts
        Events
        CSTAContexts
        IPAddress
        PerSecond
        PerPeriodSummary
        CSeq
        CallTimes
        ResponseTimes
        SIPProperties
        CallIDIdx
        AuxCallIDIdx
        Interval
        Branch_Interval
        Branch_Data
        Resource_Computation
        Resource_Usage
        MGCPCalls
        Batch_Status
        Registers
        SIPWarningResponse
        UceUceMapping
        UceCallidMapping
        TraceIDCallidMapping
    End Enum

    Public Enum IntervalType As Integer
        AllData
        BusinessHours
        EntireDay
    End Enum

    Public Enum RTTFileType
        OP_RTT
        BINARY
        Text
    End Enum

    Public Enum DevType As Integer
        H8K
        RG
        PH
        OSB
        OSS
        CDR
        SIPContext
    End Enum

    Public Enum ProgramMode
        UserMode
        Automatic
    End Enum

    Public Enum UserMode
        User
        Batch
        Graph
        SuperUser
    End Enum

    Public Enum MessageDirection
        Unknown
        Send
        Recv
    End Enum

#Region "Statistics"

    ''' <summary>
    ''' Returns the newest File_Date by sorting in descending order and parsing ExecuteScalar's
    ''' single value with CDate. The H8K query is formed first and then replaced for every other
    ''' device, which reads AuxFiles instead.
    ''' </summary>
    Friend Function GetHighDate(db As DataBase, device As DevType) As DateTime
        Try
            Dim sSQL As String = "Select %cFile_Date from %tFiles order by %cFile_Date DESC %l"
            Dim tSQL As String = FormSQL(sSQL, 1)
            Select Case device
                ' Case Is <> H8K sends every other device, including CDR and SIPContext, to
                ' AuxFiles.
                Case Is <> DevType.H8K
                    sSQL = "Select %cFile_Date from %tAuxFiles order by %cFile_Date DESC %l"
                    tSQL = FormSQL(sSQL, 1)
            End Select
            ' A Nothing result, a value CDate cannot parse, or any database exception all return
            ' the same fixed fallback date, so callers cannot tell an empty table from a failure.
            Dim Result As Object = db.ExecuteScalar(tSQL, False)
            If Result Is Nothing Then
                Return New DateTime(1980, 1, 1)
            Else
                Return CDate(Result.ToString)
            End If
        Catch
            Return New DateTime(1980, 1, 1)
        End Try
    End Function

    ''' <summary>
    ''' Mirrors GetHighDate with ascending order, giving the oldest File_Date under the same device
    ''' rule and fallback.
    ''' </summary>
    Friend Function GetLowDate(db As DataBase, device As DevType) As DateTime
        Try
            Dim sSQL As String = "Select %cFile_Date from %tFiles order by %cFile_Date ASC %l"
            Dim tSQL As String = FormSQL(sSQL, 1)
            Select Case device
                Case Is <> DevType.H8K
                    sSQL = "Select %cFile_Date from %tAuxFiles order by %cFile_Date ASC %l"
                    tSQL = FormSQL(sSQL, 1)
            End Select
            Dim Result As Object = db.ExecuteScalar(tSQL, False)
            If Result Is Nothing Then
                Return New DateTime(1980, 1, 1)
            Else
                Return CDate(Result.ToString)
            End If
        Catch
            Return New DateTime(1980, 1, 1)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Builds a one-line log fragment, e.g. " Batch=B1 File=f.cap at &lt;date&gt;-&lt;usec&gt;".
    ''' The file part appears only when the batch has files, and the time part only when an RTT
    ''' reader is attached. An exception while reading these members yields the generic error text,
    ''' not a partial string.
    ''' </summary>
    Public Function DumpBatch(Batch As clsBatch) As String
        Dim Result As String
        Try
            If Batch Is Nothing Then Return " Unable to Determine Batch Name Batch is nothing"
            Result = " Batch=" & Batch.bt_Name
            If Batch.bt_Files.Count > 0 Then Result &= " File=" & Batch.bt_Files.CurrentFile.ExtFileName
            Dim cc As clsRTTReader = Batch.bt_RTT
            If cc IsNot Nothing Then
                Result &= " at " & ToDate(cc.c_NumSec) & "-" & cc.c_uSec
            End If
            Return Result
        Catch ex As Exception
            Return " Unable to Determine Batch Name -- Some Error"
        End Try
    End Function

    ''' <summary>
    ''' Returns the files table for a device and sets DevSQL to the filter it needs. H8K clears
    ''' DevSQL, and CDR returns CDRFiles with DevSQL left as passed in. The four aux devices get a
    ''' quoted LIKE pattern, e.g. RG yields "'RG%'", which FormSQL places into " %tDevice like %v".
    ''' SIPContext sets no pattern, so the caller's incoming DevSQL is what gets formatted.
    ''' </summary>
    Public Function GetFilesDBName(dType As DevType, ByRef DevSQL As String) As String
        If dType = DevType.H8K Then
            DevSQL = ""
            Return TN(dbTable.Files)
        ElseIf dType = DevType.CDR Then
            Return TN(dbTable.CDRFiles)
        End If
        If dType = DevType.OSB Then DevSQL = "'OB%'"
        If dType = DevType.OSS Then DevSQL = "'OSS%'"
        If dType = DevType.PH Then DevSQL = "'PH%'"
        If dType = DevType.RG Then DevSQL = "'RG%'"
        DevSQL = FormSQL(" %tDevice like %v", DevSQL)
        Return TN(dbTable.AuxFiles)
    End Function

    ''' <summary>
    ''' Returns "|"-separated wildcard masks for a device; OSB, OSS, PH and RG also accept .cap.gz
    ''' names. Every DevType member has a case, so "*.*" is returned only for an integer that is not
    ''' a defined member.
    ''' </summary>
    Public Function GetFileExtention(deviceType As DevType) As String
        Dim Masks As String = "*.*"
        Select Case deviceType
            Case DevType.OSB  'Mask for Input Directory
                Masks = "*ob*.cap|osb*.cap|osb*.cap.gz"
            Case DevType.OSS
                Masks = "oss*.cap|oss*.cap.gz"
            Case DevType.PH, DevType.RG
                Masks = "*.cap|*.cap.gz"
            Case DevType.CDR
                Masks = "*.bf"
            Case DevType.H8K
                Masks = "*.gz |*.raw*|*.log"
            Case DevType.SIPContext
                Masks = "*.log*"
        End Select
        Return Masks
    End Function


    ''' <summary>
    ''' Implementers must supply all four members; ReadFilesComplete returns nothing, and Name
    ''' returns a String.
    ''' </summary>
    Public Interface StandardTasks
        Sub Clear()
        Sub Close()
        Sub ReadFilesComplete()
        Function Name() As String

    End Interface

    Public Delegate Sub UpdateDataTable(dt As DataTable)
End Module
