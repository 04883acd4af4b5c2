using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

public class InstallHelperTests
{
    // DIR with the camera host stand-in where the installer puts the camera host.
    static string InstallDir()
    {
        string dir = Run.Temp();
        Directory.CreateDirectory(Path.Combine(dir, "FENDETOCameraHost"));
        File.Copy(Path.Combine(Run.Root, "stubs", "FENDETOCameraHost.exe"), Path.Combine(dir, "FENDETOCameraHost", "FENDETOCameraHost.exe"));
        Process.Start("chmod", "+x \"" + Path.Combine(dir, "FENDETOCameraHost", "FENDETOCameraHost.exe") + "\"").WaitForExit();
        return dir;
    }

    // A running setup of that edition: a copy of sleep under its name, ended by the caller.
    static Process Setup(string name)
    {
        string exe = Path.Combine(Run.Temp(), name);
        File.Copy("/bin/sleep", exe);
        Process.Start("chmod", "+x \"" + exe + "\"").WaitForExit();
        var setup = Process.Start(new ProcessStartInfo(exe, "120") { UseShellExecute = false });
        Thread.Sleep(200);
        return setup;
    }

    [Fact]
    public void AddRecordsTheFirewallRuleForTheCameraHost()
    {
        string dir = InstallDir();
        string rules = Path.Combine(dir, "rules.txt");
        Environment.SetEnvironmentVariable("NETSH_RULES", rules);

        var run = Run.Program("InstallHelper.exe", "add", dir);

        Assert.Equal(0, run.ExitCode);
        // The firewall command is not waited for.
        for (int i = 0; i < 100 && !File.Exists(rules); i++)
            Thread.Sleep(100);
        Assert.Equal("name=FENDETOCameraHost dir=in action=allow program=" + Path.Combine(dir, "FENDETOCameraHost", "FENDETOCameraHost.exe") + " enable=yes profile=private\n", File.ReadAllText(rules));
        Assert.False(File.Exists(Path.Combine(dir, "layout.dat")) || File.Exists(Path.Combine(dir, "lite.dat")));
    }

    [Theory]
    [InlineData("GallevanLayoutSetup", "layout.dat")]
    [InlineData("GallevanLiteSetup", "lite.dat")]
    public void AddWhileAnEditionsSetupRunsMarksThatEdition(string setupName, string marker)
    {
        string dir = InstallDir();
        using (var setup = Setup(setupName))
        {
            try
            {
                var run = Run.Program("InstallHelper.exe", "add", dir);

                Assert.Equal(1, run.ExitCode);
                Assert.True(File.Exists(Path.Combine(dir, marker)));
            }
            finally
            {
                setup.Kill();
            }
        }
    }

    [Fact]
    public void RemoveWaitsForTheCameraHostUninstallAndDeletesTheMarker()
    {
        string dir = InstallDir();
        File.WriteAllText(Path.Combine(dir, "layout.dat"), "");
        using (var setup = Setup("GallevanLayoutSetup"))
        {
            try
            {
                var run = Run.Program("InstallHelper.exe", "remove", dir);

                Assert.Equal(1, run.ExitCode);
                Assert.Equal("uninstall\n", File.ReadAllText(Path.Combine(dir, "FENDETOCameraHost", "command.txt")));
                Assert.False(File.Exists(Path.Combine(dir, "layout.dat")));
            }
            finally
            {
                setup.Kill();
            }
        }
    }
}
