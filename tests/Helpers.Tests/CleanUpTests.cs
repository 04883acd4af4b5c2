/*
 * Tests the uninstall clean-up custom action by running it through MsiRun.exe, with
 * CustomActionData carrying AGENTDIR set to a temporary agent folder. The constructor first
 * isolates the registry, then builds that folder with bin/Agent.exe and writes a Version value
 * under the agent key in HKLM. One test checks that the action succeeds and removes both the
 * folder and the key. The other deletes the folder first and checks that the action fails and
 * leaves the key in place.
 */
using System.IO;
using Microsoft.Win32;
using Xunit;

public class CleanUpTests
{
    const string AgentKey = @"Software\Talvivel\InfoStage\Agent";
    readonly string agentDir = Run.Temp();

    public CleanUpTests()
    {
        // This must come before the Registry calls below, so that Run's static constructor has
        // already pointed the registry at this run's own store.
        Run.Isolate();
        Directory.CreateDirectory(Path.Combine(agentDir, "bin"));
        File.WriteAllText(Path.Combine(agentDir, "bin", "Agent.exe"), "agent");
        using (var key = Registry.LocalMachine.CreateSubKey(AgentKey))
        {
            key.SetValue("Version", "1.0");
            key.Flush();
        }
    }

    (int ExitCode, string Output) UninstallCleanup() =>
        Run.Program("MsiRun.exe", Run.Built("InstallHelper.exe"), "UninstallCleanup", "CustomActionData=AGENTDIR=" + agentDir);

    [Fact]
    public void UninstallCleanupDeletesTheAgentFolderThenItsKey()
    {
        Assert.Contains("ActionResult: Success", UninstallCleanup().Output);
        Assert.False(Directory.Exists(agentDir));
        Assert.Null(Registry.LocalMachine.OpenSubKey(AgentKey));
    }

    [Fact]
    public void UninstallCleanupFailsAndKeepsTheKeyWhenTheFolderIsMissing()
    {
        Directory.Delete(agentDir, true);

        var run = UninstallCleanup();

        Assert.Equal(1, run.ExitCode);
        Assert.Contains("ActionResult: Failure", run.Output);
        Assert.Contains("DirectoryNotFoundException", run.Output);
        using (var key = Registry.LocalMachine.OpenSubKey(AgentKey))
            Assert.Equal("1.0", key.GetValue("Version"));
    }
}
