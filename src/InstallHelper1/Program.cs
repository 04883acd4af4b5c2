/*
 * Command-line helper that takes "install" or "uninstall" as its first argument. Install makes
 * sure the application's key under HKEY_LOCAL_MACHINE holds a GUID in its AppID value, and keeps
 * any existing one that parses. Uninstall deletes the "db" file in the roaming application-data
 * folder. It then removes five named values from the same key path in the local-machine hive, the
 * current-user hive and each loaded user hive. Uninstall errors are swallowed, and only a
 * file-deletion error is logged to a text file.
 */
using System;
using System.IO;
using Microsoft.Win32;

namespace InstallHelper1
{
    class Program
    {
        /// <summary>
        /// Ends with a forward slash, so file names are appended directly to it.
        /// </summary>
        static string appDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "/Pritezo/";

        const string RegKey_Pritezo = @"SOFTWARE\Pritezo";

        const string RegKey_License = "Lic";
        const string RegKey_User = "Use";
        const string RegKey_App = "AppID";
        const string RegKey_Pword = "P";
        const string RegKey_DateStamp = "D";
        const string RegKey_Loc = "Lock";

        static void Main(string[] args)
        {
            // A missing argument, or any value other than the two verbs (compared
            // case-insensitively), ends the process with an unhandled ArgumentException.
            if (args == null || args.Length < 1)
            {
                throw new ArgumentException();
            }

            if (args[0].Equals("install", StringComparison.OrdinalIgnoreCase))
            {
                Install();
                return;
            }
            else if (args[0].Equals("uninstall", StringComparison.OrdinalIgnoreCase))
            {
                Uninstall();
                return;
            }
            else
            {
                throw new ArgumentException();
            }
        }

        public static void Install()
        {
            RegistryKey rKey = null;
            try
            {
                // Opened writable because AppID may need writing. The key is created only when
                // opening returns null, so existing values survive. Any exception here, such as
                // lacking rights to HKEY_LOCAL_MACHINE, propagates out of Main.
                rKey = Registry.LocalMachine.OpenSubKey(RegKey_Pritezo, true);
                if (rKey == null)
                {
                    rKey = Registry.LocalMachine.CreateSubKey(RegKey_Pritezo, RegistryKeyPermissionCheck.ReadWriteSubTree);
                }

                var sKey = (rKey.GetValue(RegKey_App) as string);
                Guid g;
                // A missing or unparsable AppID such as "abc" is replaced with a fresh GUID,
                // stored in its string form. A valid one is left alone, so reinstalling keeps the
                // same identifier.
                if (sKey == null || !Guid.TryParse(sKey, out g))
                {
                    g = Guid.NewGuid();
                    rKey.SetValue(RegKey_App, g);
                }
            }
            finally
            {
                if (rKey != null)
                {
                    rKey.Dispose();
                }
            }
        }

        public static void Uninstall()
        {
            // The file is deleted before the registry is cleaned. Each step catches its own
            // errors, so registry cleanup still runs if the delete fails.
            DeleteDatabase();
            CleanRegistry();
        }

        private static void DeleteDatabase()
        {
            try
            {
                File.Delete(appDataFolder + "db");
            }
            catch (Exception ex)
            {
                // The inner try keeps a failure to write the log, for example a missing folder,
                // from escaping.
                try
                {
                    using (StreamWriter sw = File.AppendText(appDataFolder + "UninstallError.txt"))
                    {
                        sw.WriteLine(ex.ToString());
                    }
                }
                catch { }
            }
        }

        private static void CleanRegistry()
        {
            CleanRegistry_Sub(Registry.LocalMachine);
            CleanRegistry_Sub(Registry.CurrentUser);

            try
            {
                // HKEY_USERS lists only loaded hives. A hive that cannot be opened writable is
                // skipped by the inner catch, so the remaining hives are still cleaned.
                foreach (var sKey in Registry.Users.GetSubKeyNames())
                {
                    try
                    {
                        var baseKey = Registry.Users.OpenSubKey(sKey, true);
                        CleanRegistry_Sub(baseKey);
                    }
                    catch { }
                }
            }
            catch { }
        }

        private static void CleanRegistry_Sub(RegistryKey baseKey)
        {
            try
            {
                using (RegistryKey rKey = baseKey.OpenSubKey(RegKey_Pritezo, true))
                {
                    if (rKey != null)
                    {
                        // Passing false makes each delete a no-op when the value is absent, so an
                        // already-clean key raises no error. The key itself and AppID remain.
                        rKey.DeleteValue(RegKey_License, false);
                        rKey.DeleteValue(RegKey_DateStamp, false);
                        rKey.DeleteValue(RegKey_Pword, false);
                        rKey.DeleteValue(RegKey_User, false);
                        rKey.DeleteValue(RegKey_Loc, false);
                    }
                }
            }
            catch { }
        }
    }
}
