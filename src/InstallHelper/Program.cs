/*
 * Acts as an install or uninstall helper, with the mode chosen by the first argument and the
 * install directory given as the second. Main strips quotes from every argument, then scans the
 * running processes to set the layout or lite flag and its marker file path. Install creates the
 * marker files and adds an inbound firewall rule for the camera host executable. Uninstall runs
 * that executable with "uninstall", waits for it, and then deletes the marker files.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace InstallHelper
{
    static class Program
    {
        /// <summary>
        /// Set only by DetectLayoutSetup, which stops scanning at the first process whose name
        /// matches.
        /// </summary>
        private static bool isLayout = false;
        private static string layoutTarget;

        private static bool isLite = false;
        private static string liteTarget;

        static void Install(string[] args)
        {
            if (isLayout)
                File.Create(layoutTarget);

            if (isLite)
                File.Create(liteTarget);

            // For args[1] = C:\App, the rule's program becomes
            // C:\App\FENDETOCameraHost\FENDETOCameraHost.exe, limited to the private profile.
            string arg = "/c netsh advfirewall firewall add rule name=\"FENDETOCameraHost\" dir=in action=allow program=\"" + Path.Combine(args[1], "FENDETOCameraHost", "FENDETOCameraHost.exe") + "\" enable=yes profile=private";
            Process.Start("CMD.exe", arg);
        }

        static void RemoveCameraHostService(string location)
        {
            var procStartInfo = new ProcessStartInfo(Path.Combine(location, "FENDETOCameraHost", "FENDETOCameraHost.exe"))
            {
                WindowStyle = ProcessWindowStyle.Minimized,
                Arguments = "uninstall"
            };

            var proc = Process.Start(procStartInfo);
            // Waiting here makes the host's own uninstall finish before the marker files are
            // removed.
            proc.WaitForExit();
        }

        static void Uninstall(string[] args)
        {
            RemoveCameraHostService(args[1]);
            if (isLayout && File.Exists(layoutTarget))
                File.Delete(layoutTarget);

            if (isLite && File.Exists(liteTarget))
                File.Delete(liteTarget);
        }

        static int Main(string[] args)
        {
            for (int i = 0; i < args.Length; i++)
            {
                // Removing quotes lets quoted paths combine cleanly and lets a quoted "add"
                // compare equal.
                args[i] = args[i].Replace("\"", string.Empty);
            }

            DetectLayoutSetup(args);

            if (args.Length > 0)
            {
                // Any other first argument, not just "uninstall", takes the uninstall path.
                if (args[0] == "add")
                    Install(args);
                else
                    Uninstall(args);
            }

            // The exit code reports whether a matching setup process was found, not whether the
            // work succeeded.
            if (!isLayout && !isLite)
                return 0;

            return 1;
        }

        static void DetectLayoutSetup(string[] args)
        {
            // IsMatch searches anywhere in the name, so "MyGallevanLayoutX64Setup" also matches.
            var regxLayout = new System.Text.RegularExpressions.Regex(@"GallevanLayout.*Setup");
            var regxLite = new System.Text.RegularExpressions.Regex(@"GallevanLite.*Setup");

            foreach (var process in Process.GetProcesses())
            {
                // An exception from one process is swallowed, and the scan goes on to the next.
                try
                {
                    if (regxLayout.IsMatch(process.ProcessName))
                    {
                        isLayout = true;
                        layoutTarget = Path.Combine(args[1], "layout.dat");
                        break;
                    }
                    else if (regxLite.IsMatch(process.ProcessName))
                    {
                        isLite = true;
                        liteTarget = Path.Combine(args[1], "lite.dat");
                        break;
                    }
                }
                catch { }
            }
        }
    }
}
