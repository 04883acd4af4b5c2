using System.IO;
using Microsoft.Win32;
using Xunit;

public class CleanUpTests
{
    public CleanUpTests() => Run.Isolate();

    const string AgentKey = @"Software\Talvivel\InfoStage\Agent";

    static string AgentFolderAndKey()
    {
        string agentDir = Run.Temp();
        Directory.CreateDirectory(Path.Combine(agentDir, "bin"));
        File.WriteAllText(Path.Combine(agentDir, "bin", "Agent.exe"), "agent");
        using (var key = Registry.LocalMachine.CreateSubKey(AgentKey))
        {
            key.SetValue("Version", "1.0");
            key.Flush();
        }
        return agentDir;
    }

    [Fact]
    public void UninstallCleanupDeletesTheAgentFolderThenItsKey()
    {
        string agentDir = AgentFolderAndKey();

        var run = Run.Program("MsiRun.exe", Run.Built("InstallHelper.exe"), "UninstallCleanup", "CustomActionData=AGENTDIR=" + agentDir);

        Assert.Contains("ActionResult: Success", run.Output);
        Assert.False(Directory.Exists(agentDir));
        using (var key = Registry.LocalMachine.OpenSubKey(AgentKey))
            Assert.Null(key);
    }

    [Fact]
    public void UninstallCleanupFailsAndKeepsTheKeyWhenTheFolderIsMissing()
    {
        string agentDir = AgentFolderAndKey();
        Directory.Delete(agentDir, true);

        var run = Run.Program("MsiRun.exe", Run.Built("InstallHelper.exe"), "UninstallCleanup", "CustomActionData=AGENTDIR=" + agentDir);

        Assert.Equal(1, run.ExitCode);
        Assert.Contains("ActionResult: Failure", run.Output);
        Assert.Contains("DirectoryNotFoundException", run.Output);
        using (var key = Registry.LocalMachine.OpenSubKey(AgentKey))
            Assert.Equal("1.0", key.GetValue("Version"));
    }
}
