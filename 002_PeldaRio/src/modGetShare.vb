Imports System.Runtime.InteropServices

Module modGetShare
    <MarshalAs(UnmanagedType.LPWStr)> Private sapiByteServer() As Char = New Char(1) {}
    <MarshalAs(UnmanagedType.LPWStr)> Private sapiByteShare() As Char = New Char(1) {}
    <MarshalAs(UnmanagedType.LPWStr)> Dim sapiServer As String
    <MarshalAs(UnmanagedType.LPWStr)> Dim sapiShare As String

    Const MAX_PREFERRED_LENGTH As Integer = -1
    Const ERROR_SUCCESS As Long = 0
    Const NERR_Success As Long = 0
    Const ERROR_ACCESS_DENIED As Long = 5
    Const ERROR_NOT_ENOUGH_MEMORY As Long = 8
    Const ERROR_NETWORK_ACCESS_DENIED As Long = 65
    Const ERROR_INVALID_PARAMETER As Long = 87
    Const ERROR_BAD_NETPATH As Long = 53
    Const ERROR_INVALID_NAME As Long = 123
    Const ERROR_INVALID_LEVEL As Long = 124
    Const ERROR_MORE_DATA As Long = 234
    Const NERR_BASE As Long = 2100
    Const NERR_NetNotStarted As Long = NERR_BASE + 2
    Const NERR_RemoteOnly As Long = NERR_BASE + 6
    Const NERR_ServerNotStarted As Long = NERR_BASE + 14
    Const NERR_BufTooSmall As Long = NERR_BASE + 23
    Const NERR_RemoteErr As Long = NERR_BASE + 27
    Const NERR_WkstaNotStarted As Long = NERR_BASE + 38
    Const NERR_BadTransactConfig As Long = NERR_BASE + 41
    Const NERR_NetNameNotFound As Long = NERR_BASE + 210
    Const NERR_InvalidComputer As Long = NERR_BASE + 251
    Public Structure SHARE_INFO_2
        <MarshalAs(UnmanagedType.LPWStr)> Public shi2_netname As String
        Public shi2_type As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public shi2_remark As String
        Public shi2_permissions As Integer
        Public shi2_max_uses As Integer
        Public shi2_current_uses As Integer
        <MarshalAs(UnmanagedType.LPWStr)> Public shi2_path As String
        <MarshalAs(UnmanagedType.LPWStr)> Public shi2_passwd As String
    End Structure

    Private Declare Ansi Function WNetGetConnection Lib "mpr.dll" Alias "WNetGetConnectionA" _
                                (ByVal lpszLocalName As String, ByVal lpszRemoteName As String, _
                                ByVal cbRemoteName As Long) As Long

    Public Declare Unicode Function NetShareGetInfo Lib "netapi32.dll" _
        (ByVal ServerName As String, ByVal ShareName As String, _
        ByVal Level As Integer, ByRef BufPtr As IntPtr) As Integer

    Public Declare Unicode Function NetApiBufferFree Lib "netapi32.dll" _
        (ByRef buffer As IntPtr) As Long


    Public Function OldCallAPI_NetShareGetInfo(ByVal NetSharePath As String) As String

        Dim v_Buffer As IntPtr
        Dim v_ShareInfo As SHARE_INFO_2
        Dim nodeL As IntPtr
        Dim nodeT As Integer
        Dim v_SystemName As String
        Dim v_ComputerName As String
        Dim v_ShareName As String
        Dim v_SharePath As String
        Try
            v_Buffer = New IntPtr(Marshal.SizeOf(GetType(SHARE_INFO_2)))

            Dim pathL As String
            pathL = NetSharePath.TrimStart()
            If pathL.Substring(0, 2) = "\\" Then
                ' "remove initial \\ in case of UNC path"
                v_SystemName = pathL.Substring(2)
            Else
                v_SystemName = pathL
                OldCallAPI_NetShareGetInfo = NetSharePath
                GoTo finished
            End If
            v_ComputerName = v_SystemName.Substring(0, v_SystemName.IndexOf("\"))
            If v_ComputerName.Length <> 0 Then

                sapiServer = "\\" + v_ComputerName

            End If
            ' "remove the computer name from the rest"
            v_SystemName = v_SystemName.Substring(v_SystemName.IndexOf("\") + 1)

            If (v_SystemName.IndexOf("\") > 0) Then
                v_ShareName = Left(v_SystemName, InStr(1, v_SystemName, "\") - 1)
                v_SystemName = Mid(v_SystemName, InStr(1, v_SystemName, "\"))
            Else
                v_ShareName = v_SystemName
                v_SystemName = ""
            End If
            sapiShare = v_ShareName.ToUpper

            If sapiServer.Length > 0 Then
                sapiByteServer = New Char(sapiServer.Length) {}
                sapiServer.CopyTo(0, sapiByteServer, 0, sapiServer.Length)
                sapiByteServer(sapiServer.Length) = vbNullChar
                sapiByteShare = New Char(sapiShare.Length) {}
                sapiShare.CopyTo(0, sapiByteShare, 0, sapiShare.Length)
                sapiByteShare(sapiShare.Length) = vbNullChar

                nodeT = NetShareGetInfo(New String(sapiByteServer), New String(sapiByteShare), 2, v_Buffer)
            Else
                nodeT = NetShareGetInfo(vbEmpty.ToString, New String(sapiByteShare), 2, v_Buffer)

            End If

            Select Case nodeT
                Case ERROR_SUCCESS
                    nodeL = v_Buffer    ' "get a pointer to the buffer"
                    v_ShareInfo = Marshal.PtrToStructure(nodeL, GetType(SHARE_INFO_2)) ' "extract the data structure from the buffer"
                    v_SharePath = v_ShareInfo.shi2_path  ' "get information back from API call"
                Case ERROR_ACCESS_DENIED
                    Throw New System.Exception("NetShareGetInfo: " & "ERROR_ACCESS_DENIED -> The user has insufficient privilege for this operation.")
                Case ERROR_NOT_ENOUGH_MEMORY
                    Throw New System.Exception("NetShareGetInfo: " & "ERROR_NOT_ENOUGH_MEMORY -> Not enough memory")
                Case ERROR_NETWORK_ACCESS_DENIED
                    Throw New System.Exception("NetShareGetInfo: " & "ERROR_NETWORK_ACCESS_DENIED -> Network access is denied.")
                Case ERROR_INVALID_PARAMETER
                    Throw New System.Exception("NetShareGetInfo: " & "ERROR_INVALID_PARAMETER Invalid parameter specified.")
                Case ERROR_BAD_NETPATH
                    Throw New System.Exception("NetShareGetInfo: " & "ERROR_BAD_NETPATH -> The network path was not found.")
                Case ERROR_INVALID_NAME
                    Throw New System.Exception("NetShareGetInfo: " & "ERROR_INVALID_NAME -> Invalid name")
                Case ERROR_INVALID_LEVEL
                    Throw New System.Exception("NetShareGetInfo: " & "ERROR_INVALID_LEVEL -> Invalid level parameter.")
                Case ERROR_MORE_DATA
                    Throw New System.Exception("NetShareGetInfo: " & "ERROR_MORE_DATA -> More data available, buffer too small.")
                Case NERR_NetNotStarted
                    Throw New System.Exception("NetShareGetInfo: " & "NERR_NetNotStarted -> Device driver not installed.")
                Case NERR_RemoteOnly
                    Throw New System.Exception("NetShareGetInfo: " & "NERR_RemoteOnly -> This operation can be performed only on a server.")
                Case NERR_ServerNotStarted
                    Throw New System.Exception("NetShareGetInfo: " & "NERR_ServerNotStarted -> Server service not installed.")
                Case NERR_BufTooSmall
                    Throw New System.Exception("NetShareGetInfo: " & "NERR_BufTooSmall -> Buffer too small for fixed-length data.")
                Case NERR_RemoteErr
                    Throw New System.Exception("NetShareGetInfo: " & "NERR_RemoteErr -> Error encountered while remotely executing function")
                Case NERR_WkstaNotStarted
                    Throw New System.Exception("NetShareGetInfo: " & "NERR_WkstaNotStarted -> The Workstation service is not started.")
                Case NERR_BadTransactConfig
                    Throw New System.Exception("NetShareGetInfo: " & "NERR_BadTransactConfig -> The server is not configured for this transaction;  IPC$ is not shared.")
                Case NERR_NetNameNotFound
                    Throw New System.Exception("NetShareGetInfo: " & "NERR_NetNameNotFound -> Sharename not found.")
                Case NERR_InvalidComputer
                    Throw New System.Exception("NetShareGetInfo: " & "NERR_InvalidComputer -> Invalid computername specified.")
                Case Else
                    Throw New System.Exception("NetShareGetInfo: " & "Unknown " & nodeT)
            End Select
            Return v_SharePath + v_SystemName
        Catch ex As Exception
            ' Return Share name from Original file path name 

            modData.lg.LogOnce("Warning -- Unable to obtain Share Name for Path=" + NetSharePath + " will use the original path name")
            Return NetSharePath
        Finally
        End Try
finished:
    End Function

End Module
