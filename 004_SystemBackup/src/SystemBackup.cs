/*
 * Backs up FENNOTIX configuration files: it copies them into a staging Backup folder on the trace
 * share, zips that folder, deletes it, and copies the zip into a folder named for the day. The
 * static fields here are filled in order by Main, so each call that reads a field must come after
 * it is assigned.
 */
using System;

namespace SystemBackup
{
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    sealed class SystemBackup
    {
        public static string FENNOTIXConfigDir =  "";
        public static string TracedataDir = "";
        public static string configDir = "";
        public static string ConfigBackup = "";
        public static string DateBackupDir = "";
        public static string ZipBinPath = "";

        [STAThread]
        public static void Main()
        {
            FENNOTIXSystemInfo.GetInstallPaths();
            BackupConfig.GetTraceDirectory();
            configDir =FENNOTIXConfigDir + "\\Config";
            // The backup root is the first two segments of TracedataDir. "D:\Share\Trace" gives
            // D:\Share\Backup and D:\Share\DateBackup. A value with no backslash, including an
            // empty one, makes data[1] throw.
            string[] data = TracedataDir.Split('\\');
            BackupConfig.CreateDirectory(data[0] + @"\" + data[1] + @"\Backup");
            BackupConfig.CreateDirectory(data[0] + @"\" + data[1] + @"\DateBackup");
            // The folder name carries the run date as MM_dd_yy, so all runs on the same day share
            // it.
            DateBackupDir = data[0] + @"\" + data[1] + @"\DateBackup\\Backup_" + DateTime.Now.ToString("MM_dd_yy");
            BackupConfig.CreateDirectory(DateBackupDir);
            ConfigBackup = data[0] + @"\" + data[1] + @"\Backup\Config";
            FENNOTIXSystemInfo.Log("Starting Backup Process...");
            Console.WriteLine("Starting Backup Process...");
            System.Threading.Thread.Sleep(50);
            BackupConfig.CreateDirectory(ConfigBackup);
            BackupConfig.BackupFiles();
            Console.WriteLine("Backup FENNOTIX configuration files");
            System.Threading.Thread.Sleep(300);
            FENNOTIXSystemInfo.Log("Backup FENNOTIX configuration files");
            FENNOTIXSystemInfo.Log("Backup Process Finished...");
            Console.WriteLine("Backup Process Finished...");
            // Zips the staging folder into root\Backup.zip, the file copied below. After fixed
            // sleeps, the staging folder is removed.
            BackupConfig.ZipData(data[0] + @"\" + data[1] + @"\Backup");
            System.Threading.Thread.Sleep(200);
            BackupConfig.DeleteDirectory(data[0] + @"\" + data[1] + @"\Backup");
            BackupConfig.DeleteFile(DateBackupDir + @"\Backup_" + DateTime.Now.ToString("MM_dd_yy") + ".zip");
            System.Threading.Thread.Sleep(200);
            BackupConfig.BackupFile(data[0] + @"\" + data[1] + @"\Backup.zip", DateBackupDir + @"\Backup_" + DateTime.Now.ToString("MM_dd_yy") + ".zip");
        }
    }
}
