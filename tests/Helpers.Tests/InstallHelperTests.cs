using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

public class InstallHelperTests
{
    readonly string dir = Run.Temp();
    readonly string cameraHost;

    public InstallHelperTests()
    {
        cameraHost = Path.Combine(Directory.CreateDirectory(Path.Combine(dir, "FENDETOCameraHost")).FullName, "FENDETOCameraHost.exe");
        File.Copy(Path.Combine(Run.Root, "stubs/FENDETOCameraHost.exe"), cameraHost);
    }

    // Runs the helper while a setup of that edition runs: a copy of sleep under its name.
    static (int ExitCode, string Output) WithSetup(string setupName, params string[] args)
    {
        string setupExe = Path.Combine(Run.Temp(), setupName);
        File.Copy("/bin/sleep", setupExe);
        using (var setup = Process.Start(setupExe, "120"))
            try
            {
                Thread.Sleep(200);
                return Run.Program("InstallHelper.exe", args);
            }
            finally
            {
                setup.Kill();
            }
    }

    [Fact]
    public void AddRecordsTheFirewallRuleForTheCameraHost()
    {
        string rules = Path.Combine(dir, "rules.txt");
        // The helper's child processes inherit NETSH_RULES, which names the file where the
        // firewall command records the rule it is given.
        Environment.SetEnvironmentVariable("NETSH_RULES", rules);

        Assert.Equal(0, Run.Program("InstallHelper.exe", "add", dir).ExitCode);

        // The firewall command is not waited for.
        for (int i = 0; i < 100 && !File.Exists(rules); i++)
            Thread.Sleep(100);
        Assert.Equal("name=FENDETOCameraHost dir=in action=allow program=" + cameraHost + " enable=yes profile=private\n", File.ReadAllText(rules));
        // Only rules.txt may be left at the top level, because no edition marker is written when
        // no setup is running.
        Assert.Equal(new[] { Path.Combine(dir, "rules.txt") }, Directory.GetFiles(dir));
    }

    [Theory]
    [InlineData("GallevanLayoutSetup", "layout.dat")]
    [InlineData("GallevanLiteSetup", "lite.dat")]
    public void AddWhileAnEditionsSetupRunsMarksThatEdition(string setupName, string marker)
    {
        // The helper exits with 1 rather than 0 when a setup is running.
        Assert.Equal(1, WithSetup(setupName, "add", dir).ExitCode);
        Assert.True(File.Exists(Path.Combine(dir, marker)));
    }

    [Fact]
    public void RemoveWaitsForTheCameraHostUninstallAndDeletesTheMarker()
    {
        File.WriteAllText(Path.Combine(dir, "layout.dat"), "");

        Assert.Equal(1, WithSetup("GallevanLayoutSetup", "remove", dir).ExitCode);
        Assert.Equal("uninstall\n", File.ReadAllText(Path.Combine(dir, "FENDETOCameraHost", "command.txt")));
        Assert.False(File.Exists(Path.Combine(dir, "layout.dat")));
    }
}
