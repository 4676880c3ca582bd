/*
 * Backs up FENNOTIX configuration files and handles the folders and archive around them for Main.
 * Main resolves the install and trace paths, creates the folders, copies the files, zips the
 * staging folder and then deletes it. All paths come from the static fields of SystemBackup, so
 * BackupFiles only works after Main has set configDir and ConfigBackup. Most failures are caught
 * and written with FENNOTIXSystemInfo.Log, so one missing file or folder does not end the run.
 */
using System;
using System.Threading;
using Microsoft.VisualBasic.CompilerServices;

namespace SystemBackup
{
    [StandardModule]
    sealed class BackupConfig
    {
        /// <summary>
        /// Copies each listed name from configDir to ConfigBackup in turn. A missing source only
        /// logs an error for that name, so ConfigBackup ends up holding whichever of these files
        /// exist.
        /// </summary>
        public static void BackupFiles()
        {
            BackupFile(SystemBackup.configDir + @"\install.xml", SystemBackup.ConfigBackup + @"\install.xml");
            BackupFile(SystemBackup.configDir + @"\restricted.txt", SystemBackup.ConfigBackup + @"\restricted.txt");
            BackupFile(SystemBackup.configDir + @"\ixlaria_context.conf", SystemBackup.ConfigBackup + @"\ixlaria_context.conf");
            BackupFile(SystemBackup.configDir + @"\trustedIP.txt", SystemBackup.ConfigBackup + @"\trustedIP.txt");
            BackupFile(SystemBackup.configDir + @"\branches.tmpl", SystemBackup.ConfigBackup + @"\branches.tmpl");
            BackupFile(SystemBackup.configDir + @"\cats.txt", SystemBackup.ConfigBackup + @"\cats.txt");
            BackupFile(SystemBackup.configDir + @"\jqsproc.txt", SystemBackup.ConfigBackup + @"\jqsproc.txt");
            BackupFile(SystemBackup.configDir + @"\passconfig.ini", SystemBackup.ConfigBackup + @"\passconfig.ini");
            BackupFile(SystemBackup.configDir + @"\Options.ini", SystemBackup.ConfigBackup + @"\Options.ini");
            BackupFile(SystemBackup.configDir + @"\restricted.txt.bak", SystemBackup.ConfigBackup + @"\restricted.txt.bak");
            BackupFile(SystemBackup.configDir + @"\trustedIP.txt", SystemBackup.ConfigBackup + @"\trustedIP.txt");
            BackupFile(SystemBackup.configDir + @"\TimeZone.txt", SystemBackup.ConfigBackup + @"\TimeZone.txt");
            BackupFile(SystemBackup.configDir + @"\TLSConfig.xml", SystemBackup.ConfigBackup + @"\TLSConfig.xml");
        }
        /// <summary>
        /// Copies with overwrite on, so any earlier copy at the destination is replaced. Returns
        /// false if the copy throws, for example when the source or the destination folder is
        /// missing. The 50 ms pause runs after every attempt, whether it succeeded or failed.
        /// </summary>
        public static bool BackupFile(string source, string destination)
        {
            try
            {
                System.IO.File.Copy(source, destination, true);
                FENNOTIXSystemInfo.Log("Backup file: " + source + " to " + destination);
                Console.WriteLine("Backup file: " + source + " to " + destination);
                Thread.Sleep(50);
            }
            catch (Exception ex)
            {
                // SetProjectError records the exception in the Visual Basic Err object and
                // ClearProjectError resets it; every catch in these files uses the same pair.
                ProjectData.SetProjectError(ex);
                Exception exception = ex;
                FENNOTIXSystemInfo.Log("Error:  Unable to backup file: " + source + " to " + destination);
                Console.WriteLine("Error:  Unable to backup file: " + source + " to " + destination);
                Thread.Sleep(50);
                ProjectData.ClearProjectError();
                return false;
            }
            return true;
        }
	

        public static void DeleteFile(string file)
        {
            // A missing file is skipped without a message. Only a failed delete of an existing
            // file is logged, with the full exception text.
            if (System.IO.File.Exists(file))
            {
                try
                {
                    System.IO.File.Delete(file);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception exception = ex;
                    FENNOTIXSystemInfo.Log("Error:  Unable to delete file: " + file + " " + exception.ToString());
                    ProjectData.ClearProjectError();
                }
            }
        }


        /// <summary>
        /// Returns true if the folder already exists or was created, and false only after a failed
        /// create. On failure it blocks on Console.ReadLine until a line is entered, so an
        /// unattended run waits there.
        /// </summary>
        public static bool CreateDirectory(string Dir)
        {
            bool result = true;
            if (!System.IO.Directory.Exists(Dir))
            {
                try
                {
                    System.IO.Directory.CreateDirectory(Dir);
                    FENNOTIXSystemInfo.Log("Create " + Dir + " folder");
                    Console.WriteLine("Create " + Dir + " folder");
                    Thread.Sleep(50);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception exception = ex;
                    FENNOTIXSystemInfo.Log("Error:  Unable to create backup directory: " + Dir);
                    Console.WriteLine("Error:  Unable to create backup directory: " + Dir);
			Console.ReadLine();
                    result = false;
                    ProjectData.ClearProjectError();
                }
            }
            return result;
        }


        public static void DeleteDirectory(string Directory)
        {
            try
            {
                // Deletes recursively, contents included. If the folder is missing or a file is
                // locked, the delete throws; the exception is caught and logged, and whatever was
                // not removed stays.
                System.IO.Directory.Delete(Directory, true);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception exception = ex;
                FENNOTIXSystemInfo.Log("Unable to delete " + Directory + " folder");
                ProjectData.ClearProjectError();
            }
        }


        public static void GetTraceDirectory()
        {
            // If FENNOTIX.ini is absent, TracedataDir keeps its previous value, which is empty on a
            // fresh start.
            if (System.IO.File.Exists(SystemBackup.FENNOTIXConfigDir + @"\Config\FENNOTIX.ini"))
            {
                // ReadAllLines is outside any try, so an unreadable file throws out to Main.
                string[] readAllLines = System.IO.File.ReadAllLines(SystemBackup.FENNOTIXConfigDir + @"\Config\FENNOTIX.ini");
                int index = 0;
                while (index < readAllLines.Length)
                {
                    var line = readAllLines[index];
                    var arrLine = line.Split('=');
                    // Matches on the key after trimming and lower-casing, so "TraceDataSharePath =
                    // D:\Share\Trace" sets TracedataDir to "D:\Share\Trace". A value that contains
                    // '=' splits into three parts and is skipped. If the key appears more than
                    // once, the last one wins.
                    if (arrLine.Length == 2 && arrLine[0].Trim().ToLower() == "tracedatasharepath")
                    {
                        SystemBackup.TracedataDir = arrLine[1].Trim();
                    }
                    index = index + 1;
                }
            }
        }


        public static void ZipData(string path)
        {
            // Clears any earlier archive first. For path "D:\Share\Backup" this removes
            // "D:\Share\Backup.zip", the file Main later copies into the dated folder.
            if (System.IO.File.Exists(path + ".zip"))
            {
                try
                {
                    System.IO.File.Delete(path + ".zip");
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception exception = ex;
                    FENNOTIXSystemInfo.Log("Unable to delete file " + path + ".zip");
                    ProjectData.ClearProjectError();
                }
            }
            Thread.Sleep(50);
            if (System.IO.File.Exists(SystemBackup.ZipBinPath + @"\Zip\zipdata.php"))
            {
                try
                {
                    // Starts zipdata.php through the shell with the quoted folder path as its
                    // argument and does not wait for it to exit. The 2000 ms sleep is the only
                    // delay before Main goes on. If the script is absent, nothing is compressed
                    // and nothing is logged.
                    System.Diagnostics.Process.Start(SystemBackup.ZipBinPath + @"\Zip\zipdata.php", "\"" + path + "\"");
                    Thread.Sleep(2000);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception exception = ex;
                    FENNOTIXSystemInfo.Log("Unable to compress files ");
                    FENNOTIXSystemInfo.Log(exception.ToString());
                    ProjectData.ClearProjectError();
                }
            }
        }

    }    
}
