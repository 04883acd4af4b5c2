using System;
using System.Diagnostics;
using System.IO;
using Xunit;

// Each program runs in its own mono process, as the installer runs it, with the stand-ins of
// stubs/ on PATH and LD_LIBRARY_PATH, and this run's own home, AppData and registry. This process
// shares the registry's machine hives with them, so that a test can set up and read them.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

static class Run
{
    public static readonly string Root = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../.."));
    public static readonly string Home = Temp();

    static Run()
    {
        Environment.SetEnvironmentVariable("HOME", Home);
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", null);
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Home, "registry"));
        Environment.SetEnvironmentVariable("LD_LIBRARY_PATH", Path.Combine(Root, "stubs/lib"));
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Root, "stubs/bin") + ":" + Environment.GetEnvironmentVariable("PATH"));
    }

    // A test class that uses the registry calls this first, so that the above comes before it.
    public static void Isolate() { }

    public static string Temp() => Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;

    public static string Built(string exe) => Path.Combine(AppContext.BaseDirectory, exe);

    public static (int ExitCode, string Output) Program(string exe, params string[] args)
    {
        var info = new ProcessStartInfo("mono", "\"" + Built(exe) + "\"" + string.Concat(Array.ConvertAll(args, a => " \"" + a + "\"")))
        {
            UseShellExecute = false,
            RedirectStandardOutput = true,
            RedirectStandardError = true,
        };
        using (var process = Process.Start(info))
        {
            var error = process.StandardError.ReadToEndAsync();
            string output = process.StandardOutput.ReadToEnd();
            Assert.True(process.WaitForExit(60000), exe + " did not end");
            return (process.ExitCode, output + error.Result);
        }
    }
}
