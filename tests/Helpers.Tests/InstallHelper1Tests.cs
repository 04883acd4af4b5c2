using System;
using System.IO;
using Microsoft.Win32;
using Xunit;

public class InstallHelper1Tests
{
    public InstallHelper1Tests() => Run.Isolate();

    const string PritezoKey = @"SOFTWARE\Pritezo";
    static readonly string[] Cleaned = { "Lic", "Use", "P", "D", "Lock" };

    static string AppId()
    {
        using (var key = Registry.LocalMachine.OpenSubKey(PritezoKey))
            return (string)key.GetValue("AppID");
    }

    [Fact]
    public void InstallGivesAnAppIdInPlaceOfOneThatDoesNotParseAndKeepsIt()
    {
        using (var key = Registry.LocalMachine.CreateSubKey(PritezoKey))
        {
            key.SetValue("AppID", "not a guid");
            key.Flush();
        }

        Assert.Equal(0, Run.Program("InstallHelper1.exe", "install").ExitCode);
        string first = AppId();
        Assert.True(Guid.TryParse(first, out _), first);

        Assert.Equal(0, Run.Program("InstallHelper1.exe", "install").ExitCode);
        Assert.Equal(first, AppId());
    }

    [Fact]
    public void UninstallDeletesTheDatabaseAndTheLicenceValuesOfEveryHiveButKeepsTheAppId()
    {
        string data = Path.Combine(Run.Home, ".config", "Pritezo");
        Directory.CreateDirectory(data);
        File.WriteAllText(Path.Combine(data, "db"), "data");
        // HKCU is left out: Mono keeps it under the home that this process started with.
        RegistryKey[] hives = { Registry.LocalMachine, Registry.Users.CreateSubKey("S-1-5-21-1001") };
        foreach (var hive in hives)
            using (var key = hive.CreateSubKey(PritezoKey))
            {
                foreach (string name in Cleaned)
                    key.SetValue(name, "1");
                key.SetValue("AppID", Guid.Empty.ToString());
                key.Flush();
            }

        var run = Run.Program("InstallHelper1.exe", "uninstall");

        Assert.Equal(0, run.ExitCode);
        Assert.False(File.Exists(Path.Combine(data, "db")));
        foreach (var hive in hives)
            using (var key = hive.OpenSubKey(PritezoKey))
            {
                Assert.Equal(new[] { "AppID" }, key.GetValueNames());
                Assert.Equal(Guid.Empty.ToString(), key.GetValue("AppID"));
            }
    }

    [Theory]
    [InlineData()]
    [InlineData("remove")]
    public void AnyOtherCommandFails(params string[] args)
    {
        var run = Run.Program("InstallHelper1.exe", args);

        Assert.NotEqual(0, run.ExitCode);
        Assert.Contains("ArgumentException", run.Output);
    }
}
