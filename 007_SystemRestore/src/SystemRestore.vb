' Holds the shared path variables and runs the restore in a fixed order. It reads the registry
' paths and finds the trace directory. If Backup.zip exists, it stops the services, launches the
' unpack script, copies the config files and restarts the services. It then removes the unpacked
' folder and keeps the log under Config.
Imports System.Environment
Imports System.IO
Module SystemRestore


    Public configDir As String = ""
    Public BackupDir As String = ""

    Public UnZipPath As String = ""
    Public FENNOTIXConfigDir As String = ""
    Public FENNOTIXInstallDir As String = ""
    ''' <summary>
    ''' Stays empty unless GetTraceDirectory finds its key, in which case the zip check looks for
    ''' "\Backup.zip".
    ''' </summary>
    Public TracedataDir As String =""

    Sub Main()
      
            ' Order matters: GetTraceDirectory reads the INI file under FENNOTIXConfigDir, which
            ' SystemInfo sets.
            SystemInfo()
            GetTraceDirectory()
          

            ' Restore configuration form the FENNOTIXBackup directory

            If File.Exists(TracedataDir + "\Backup.zip") Then

                configDir = BackupDir & "\" & "Config"
                Log("Finished System Restore configuration")
                Console.WriteLine("Finished System Restore configuration")
                Threading.Thread.Sleep(50)
                'Stop Ixlaria services
                Console.WriteLine("Stopping FENNOTIX services.Please wait...")
                ' The Boolean result is discarded, so the restore continues even if a service did
                ' not stop.
                stopFENNOTIXServices()
                Console.WriteLine("FENNOTIX Services finished successfully")
                Threading.Thread.Sleep(50)
                Threading.Thread.Sleep(100)

                'unzip Backup.zip file

                unzipdata()
                Threading.Thread.Sleep(1000)
                'Copy files from Backup directory to Backup folder
                CopyFiles()


                ' Start FENNOTIX Services
            
             Console.WriteLine("Starting FENNOTIX services.Please wait...")
            
                startFENNOTIXServices()

            Console.WriteLine("FENNOTIX Services started successfully")

            Threading.Thread.Sleep(50)

                'remove Backup.zip folder
                DeleteDirectory(TracedataDir + "\" + "Backup")
                ' A copy followed by a delete acts as the move, since MoveFile only copies.
                MoveFile(BackupDir + "\" + "Restore.log", BackupDir + "\Config\Restore.log")
                DeleteFile(BackupDir + "\" + "Restore.log")

                Threading.Thread.Sleep(50)
                Console.WriteLine("FENNOTIX Restore process finished successfully")
            Else

                ' Waits for Enter so the message stays visible, then exits with code 1.
                Console.WriteLine("Backup file:" + TracedataDir +"\Backup.zip" + " does not exists. Restore process can not continue")
                Console.ReadLine()
                Environment.Exit(1)

            End If

    End Sub


End Module
