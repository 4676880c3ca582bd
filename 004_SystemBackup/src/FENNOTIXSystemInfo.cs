/*
 * Provides logging and registry lookups for the backup run. GetInstallPaths reads the install and
 * config paths from the FENNOTIX Settings key into the shared SystemBackup fields. Log appends
 * timestamped lines to Backup.log under configDir. Main sets configDir only after GetInstallPaths
 * returns, so anything logged during that lookup goes to "\Backup.log" at the root of the current
 * drive.
 */
using System;
using SystemBackup;
using SystemBackup.My;

namespace SystemBackup
{
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    sealed class FENNOTIXSystemInfo
    {
        public static void Log(string s)
        {
            string logfilepath = SystemBackup.configDir+@"\Backup.log";
            // Each line starts with month, day and time down to ten-thousandths of a second, then
            // " -- " and the message.
            string Data = Microsoft.VisualBasic.DateAndTime.Now.ToString("MM-dd HH:mm:ss-ffff") + " -- " + s;
            // A read-only log is made writable, or deleted if that fails, and then a 4000 ms pause
            // runs. A failed append is swallowed, so logging does not stop the backup.
            if (System.IO.File.Exists(logfilepath) && (System.IO.File.GetAttributes(logfilepath) & System.IO.FileAttributes.ReadOnly) == System.IO.FileAttributes.ReadOnly)
            {
                try
                {
                    System.IO.File.SetAttributes(logfilepath, System.IO.FileAttributes.Normal);
                }
                catch (Exception ex)
                {
                    Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    try { System.IO.File.Delete(logfilepath); } catch (Exception) { }
                    Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
                }
                System.Threading.Thread.Sleep(4000);
            }
            try
            {
                System.IO.File.AppendAllText(logfilepath, Data + "\r\n");
            }
            catch (Exception ex4)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex4);
                Exception ex3 = ex4;
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }
        }


        public static string getRegistryValue(string key, string value, string d)
        {
            string result = d;
            try
            {
                
                // If the value is missing, GetValue returns null and ToString throws. The catch
                // then logs the exception and d is returned unchanged.
                result = global::SystemBackup.My.MyProject.Computer.Registry.GetValue(key, value, null).ToString();
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                FENNOTIXSystemInfo.Log( ex2.ToString() );
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
            }
            return result;
        }


        public static void GetInstallPaths()
        {
            bool IS64Bit = false;
            // Uses a binary, case-sensitive compare. An unset variable compares as empty, which
            // selects the non-Wow6432Node key.
            if (Microsoft.VisualBasic.CompilerServices.Operators.CompareString(System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE"), "AMD64", false) == 0)
            {
                IS64Bit = true;
            }
            if (IS64Bit)
            {
                SystemBackup.ZipBinPath = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(global::SystemBackup.My.MyProject.Computer.Registry.GetValue( @"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "InstallPath", null));
                // ConfigPath falls back to null. A missing value leaves FENNOTIXConfigDir null,
                // and configDir then becomes "\Config".
                SystemBackup.FENNOTIXConfigDir = getRegistryValue( @"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FENNOTIX\Settings", "ConfigPath", null);
            }
            else
            {
                SystemBackup.ZipBinPath = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(global::SystemBackup.My.MyProject.Computer.Registry.GetValue( @"HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "InstallPath", null));
                SystemBackup.FENNOTIXConfigDir = getRegistryValue( @"HKEY_LOCAL_MACHINE\SOFTWARE\FENNOTIX\Settings", "ConfigPath", null);
            }
        }

    }
}
