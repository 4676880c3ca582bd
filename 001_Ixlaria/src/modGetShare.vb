Imports System.Runtime.InteropServices

Module modGetShare
    Public Structure SHARE_INFO_2
        <MarshalAs(UnmanagedType.LPWStr)> Public shi2_netname As String
        Public shi2_type As Int32
        <MarshalAs(UnmanagedType.LPWStr)> Public shi2_remark As String
        Public shi2_permissions As Int32
        Public shi2_max_uses As Int32
        Public shi2_current_uses As Int32
        <MarshalAs(UnmanagedType.LPWStr)> Public shi2_path As String
        <MarshalAs(UnmanagedType.LPWStr)> Public shi2_passwd As String
    End Structure

    Const MAX_PREFERRED_LENGTH = -1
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
    Const NERR_NetNotStarted = (NERR_BASE + 2)
    Const NERR_RemoteOnly = (NERR_BASE + 6)
    Const NERR_ServerNotStarted = (NERR_BASE + 14)
    Const NERR_BufTooSmall = (NERR_BASE + 23)
    Const NERR_RemoteErr = (NERR_BASE + 27)
    Const NERR_WkstaNotStarted = (NERR_BASE + 38)
    Const NERR_BadTransactConfig = (NERR_BASE + 41)
    Const NERR_NetNameNotFound = (NERR_BASE + 210)
    Const NERR_InvalidComputer = (NERR_BASE + 251)

    Declare Unicode Function NetShareGetInfo Lib "netapi32.dll" _
    (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef ServerName As String, _
     <MarshalAs(UnmanagedType.VBByRefStr)> ByRef ShareName As String, _
    ByVal Level As Integer, ByRef BufPtr As IntPtr) As Integer

    Declare Unicode Function NetApiBufferFree Lib "netapi32.dll" _
     (ByRef buffer As IntPtr) As Long

    Private Declare Function WNetGetConnection Lib "mpr.dll" Alias _
    "WNetGetConnectionA" (ByVal lpszLocalName As String, ByVal _
    lpszRemoteName As _
    String, ByVal cbRemoteName As Long) As Long

    <MarshalAs(UnmanagedType.LPWStr)> Private sapiServer As String
    <MarshalAs(UnmanagedType.LPWStr)> Private sapiShare As String
    <MarshalAs(UnmanagedType.LPWStr)> Private sapiByteServer(1) As Char
    <MarshalAs(UnmanagedType.LPWStr)> Private sapiByteShare(1) As Char

    Public Function OldCallAPI_NetShareGetInfo(ByVal NetSharePath As String) As String
        Try
            Dim valuetype As Integer
            Dim Error_Condition As Integer, ptrInfo As IntPtr
            Dim ShareInfo2 As New SHARE_INFO_2
            valuetype = Marshal.SizeOf(GetType(SHARE_INFO_2))
            Dim ServerName As String
            ptrInfo = New IntPtr(valuetype)
            Dim localpath As String
            Dim netsharename As String
            'Find Server - Share name
            localpath = NetSharePath.TrimStart()
            If localpath.Substring(0, 2) = "\\" Then
                localpath = localpath.Substring(2)
                ServerName = localpath.Substring(0, localpath.IndexOf("\"))
                If (ServerName.Length <> 0) Then sapiServer = "\\" & ServerName
                localpath = localpath.Substring(localpath.IndexOf("\") + 1)
                If localpath.IndexOf("\") > 0 Then
                    netsharename = Left(localpath, InStr(1, localpath, "\") - 1)
                    localpath = Mid(localpath, InStr(1, localpath, "\"))
                Else
                    netsharename = localpath
                    localpath = ""
                End If

                sapiShare = netsharename.ToUpper
            Else
                Return NetSharePath
            End If

            If (sapiServer.Length > 0) Then
                ReDim sapiByteServer(sapiServer.Length)
                sapiServer.CopyTo(0, sapiByteServer, 0, _
            sapiServer.Length)
                sapiByteServer(sapiServer.Length) = vbNullChar
                ReDim sapiByteShare(sapiShare.Length)
                sapiShare.CopyTo(0, sapiByteShare, 0, _
            sapiShare.Length)
                sapiByteShare(sapiShare.Length) = vbNullChar
                Error_Condition = NetShareGetInfo(New String(sapiByteServer), _
            New String(sapiByteShare), 2, ptrInfo)
            Else
                Error_Condition = NetShareGetInfo(vbEmpty, _
            New String(sapiByteShare), 2, ptrInfo)
            End If
            If Error_Condition = ERROR_SUCCESS Then
                Dim ptr2 As IntPtr = ptrInfo
                ShareInfo2 = CType(Marshal.PtrToStructure(ptr2, _
            GetType(SHARE_INFO_2)), SHARE_INFO_2)
                ServerName = ShareInfo2.shi2_path
            Else
                Select Case Error_Condition
                    Case ERROR_ACCESS_DENIED
                        Throw New System.Exception( _
                "NetShareGetInfo: ERROR_ACCESS_DENIED -> " & _
                "The user has insufficient privilege for this operation.")
                    Case ERROR_NOT_ENOUGH_MEMORY
                        Throw New System.Exception( _
                "NetShareGetInfo: ERROR_NOT_ENOUGH_MEMORY -> " & _
                "Not enough memory")
                    Case ERROR_NETWORK_ACCESS_DENIED
                        Throw New System.Exception( _
                "NetShareGetInfo: ERROR_NETWORK_ACCESS_DENIED -> " & _
                "Network access is denied.")
                    Case ERROR_INVALID_PARAMETER
                        Throw New System.Exception( _
                        "NetShareGetInfo: " & _
                        "ERROR_INVALID_PARAMETER Invalid parameter specified.")
                    Case ERROR_BAD_NETPATH
                        Throw New System.Exception( _
                "NetShareGetInfo: ERROR_BAD_NETPATH -> " & _
                "The network path was not found.")
                    Case ERROR_INVALID_NAME
                        Throw New System.Exception( _
                "NetShareGetInfo: ERROR_INVALID_NAME -> " & _
                "Invalid name")
                    Case ERROR_INVALID_LEVEL
                        Throw New System.Exception( _
                "NetShareGetInfo: ERROR_INVALID_LEVEL -> " & _
                "Invalid level parameter.")
                    Case ERROR_MORE_DATA
                        Throw New System.Exception( _
                "NetShareGetInfo: ERROR_MORE_DATA -> " & _
                "More data available, buffer too small.")
                    Case NERR_NetNotStarted
                        Throw New System.Exception( _
                "NetShareGetInfo: NERR_NetNotStarted -> " & _
                "Device driver not installed.")
                    Case NERR_RemoteOnly
                        Throw New System.Exception( _
                "NetShareGetInfo: NERR_RemoteOnly -> " & _
                "This operation can be performed only on a server.")
                    Case NERR_ServerNotStarted
                        Throw New System.Exception( _
                "NetShareGetInfo: NERR_ServerNotStarted -> " & _
                "Server service not installed.")
                    Case NERR_BufTooSmall
                        Throw New System.Exception( _
                "NetShareGetInfo: NERR_BufTooSmall -> " & _
                "Buffer too small for fixed-length data.")
                    Case NERR_RemoteErr
                        Throw New System.Exception( _
                "NetShareGetInfo: NERR_RemoteErr -> " & _
                "Error encountered while remotely executing function")
                    Case NERR_WkstaNotStarted
                        Throw New System.Exception( _
                "NetShareGetInfo: NERR_WkstaNotStarted -> " & _
                "The Workstation service is not started.")
                    Case NERR_BadTransactConfig
                        Throw New System.Exception( _
                "NetShareGetInfo: NERR_BadTransactConfig -> " & _
                "The server is not configured for this transaction;  " & _
                    "IPC$ is not shared.")
                    Case NERR_NetNameNotFound
                        Throw New System.Exception( _
                "NetShareGetInfo: NERR_NetNameNotFound -> " & _
                "Sharename not found.")
                    Case NERR_InvalidComputer
                        Throw New System.Exception( _
                "NetShareGetInfo: NERR_InvalidComputer -> Invalid " & _
                "computername specified.")
                    Case Else
                        Throw New System.Exception( _
                "NetShareGetInfo: Unknown " & Error_Condition)
                End Select
            End If
            'Create the %comp%\sharename\remainingpath
            Return ServerName & localpath
        Catch ex As Exception
            lg.LogOnce("Warning -- Unable to obtain Share Name for Path=" & NetSharePath & " will use the original path name")
            Return NetSharePath
        End Try
    End Function
End Module
