/*
 * Runs InstallHelper1.exe with install, uninstall or some other command, each in its own process,
 * and checks the registry values and files that it leaves behind. Each test writes its starting
 * values under the app key and flushes them before the helper runs. It then reopens the key
 * afterwards, through AppId or OpenSubKey, to read the result.
 */
using System;
using System.IO;
using Microsoft.Win32;
using Xunit;

public class InstallHelper1Tests
{
    const string PritezoKey = @"SOFTWARE\Pritezo";

    public InstallHelper1Tests() => Run.Isolate();

    // Mono reads a key's values again only once every handle to it is closed.
    static object AppId()
    {
        using (var key = Registry.LocalMachine.OpenSubKey(PritezoKey))
            return key.GetValue("AppID");
    }

    [Fact]
    public void InstallGivesAnAppIdInPlaceOfOneThatDoesNotParseAndKeepsIt()
    {
        using (var key = Registry.LocalMachine.CreateSubKey(PritezoKey))
        {
            key.SetValue("AppID", "not a guid");
            key.Flush();
        }

        // The first install replaces the value that does not parse with a GUID, and the second
        // install must leave that GUID unchanged.
        Assert.Equal(0, Run.Program("InstallHelper1.exe", "install").ExitCode);
        object first = AppId();
        Assert.True(Guid.TryParse((string)first, out _));
        Assert.Equal(0, Run.Program("InstallHelper1.exe", "install").ExitCode);
        Assert.Equal(first, AppId());
    }

    [Fact]
    public void UninstallDeletesTheDatabaseAndTheLicenceValuesOfEveryHiveButKeepsTheAppId()
    {
        string db = Path.Combine(Directory.CreateDirectory(Path.Combine(Run.Home, ".config/Pritezo")).FullName, "db");
        File.WriteAllText(db, "data");
        // HKCU is left out: Mono keeps it under the home that this process started with.
        RegistryKey[] hives = { Registry.LocalMachine, Registry.Users.CreateSubKey("S-1-5-21-1001") };
        foreach (var hive in hives)
            using (var key = hive.CreateSubKey(PritezoKey))
            {
                foreach (string name in new[] { "Lic", "Use", "P", "D", "Lock", "AppID" })
                    key.SetValue(name, "1");
                key.Flush();
            }

        Assert.Equal(0, Run.Program("InstallHelper1.exe", "uninstall").ExitCode);
        Assert.False(File.Exists(db));
        foreach (var hive in hives)
            using (var key = hive.OpenSubKey(PritezoKey))
                Assert.Equal(new[] { "AppID" }, key.GetValueNames());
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
