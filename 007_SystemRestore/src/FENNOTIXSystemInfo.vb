' Reads the product's install and config paths from the registry into the shared module variables,
' and appends timestamped lines to a restore log. SystemInfo has to run first, because Log builds
' its file path from BackupDir, which SystemInfo fills through getRegistryValue.
Imports System.Environment

Imports System
Imports System.IO
Module FENNOTIXSystemInfo
    ''' <summary>
    ''' On 64-bit Windows the product's keys are read under Wow6432Node. BackupDir and
    ''' FENNOTIXConfigDir both come from ConfigPath.
    ''' </summary>
    Sub SystemInfo()
        Dim is64bits As Boolean = False
        ' The comparison is exact, so any other value, or an unset variable, takes the
        ' non-Wow6432Node branch.
        If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64" Then
            is64bits = True
        End If
        ' BackupDir is still empty at this point, so this entry goes to the path "\Restore.log".
        Log("Starting FENNOTIX Restore process...")
        Console.WriteLine("Starting FENNOTIX Restore process...")
        Threading.Thread.Sleep(50)
        If is64bits = True Then
            ' GetValue gives Nothing when the key or value is absent, and CStr passes that Nothing
            ' through to UnZipPath.
            UnZipPath = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallPath", Nothing))
            BackupDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "ConfigPath", Nothing)
            FENNOTIXConfigDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "ConfigPath", Nothing)
        Else
            UnZipPath = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", Nothing))
            BackupDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", Nothing)
            FENNOTIXConfigDir = getRegistryValue("HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", Nothing)
        End If
    End Sub

    Sub Log(ByVal s As String)
        Dim logfile As String = BackupDir & "\Restore.log"

        s = Format(Now, "MM-dd HH:mm:ss-ffff") & " -- " & s
        'First, check and delete the log file if necessary.

        If System.IO.File.Exists((logfile)) Then

            ' The attribute is cleared, or the file is deleted if clearing fails, so that the
            ' append below can write; the two-second pause follows either attempt.
            If (System.IO.File.GetAttributes(logfile) And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                Try
                    System.IO.File.SetAttributes(logfile, IO.FileAttributes.Normal)
                Catch ex As Exception
                    Try
                        System.IO.File.Delete((logfile))
                    Catch
                    End Try
                End Try
                Threading.Thread.Sleep(2000)
            End If
            
       End If


        ' AppendAllText creates the file when it is absent, and any write error is swallowed, so a
        ' failed entry is simply lost.
        Try
            System.IO.File.AppendAllText(logfile, (s & vbCrLf))
        Catch ex As Exception

        End Try
    End Sub


    Private Function getRegistryValue(ByVal key As String, ByVal value As String, ByVal d As String) As String
        ' Falls back to d both when the lookup throws and when GetValue returns Nothing, since
        ' ToString on Nothing raises an exception that the empty Catch absorbs.
        Dim k As String = d

        Try
            k = My.Computer.Registry.GetValue(key, value, Nothing).ToString()

        Catch ex As Exception

        End Try
        Return k
    End Function

End Module
