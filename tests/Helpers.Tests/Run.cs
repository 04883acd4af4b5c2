using System;
using System.Diagnostics;
using System.IO;
using Xunit;

// The helpers are started as the installer starts them: each run in its own mono process, with
// the stand-ins of stubs/ found through PATH and LD_LIBRARY_PATH, and the home, AppData and
// registry of this test run. This process shares the registry's machine hives with them, so that
// a test can set up and read them.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

static class Run
{
    public static readonly string Root = FindRoot(AppContext.BaseDirectory);
    public static readonly string Home = Temp();

    static Run()
    {
        Environment.SetEnvironmentVariable("HOME", Home);
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", null);
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Home, "registry"));
        Environment.SetEnvironmentVariable("LD_LIBRARY_PATH", Path.Combine(Root, "stubs", "lib"));
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Root, "stubs", "bin") + ":" + Environment.GetEnvironmentVariable("PATH"));
    }

    // Called by a test class that reads or writes the registry before it runs a program: the
    // static constructor must have pointed this process at the run's own registry first.
    public static void Isolate() { }

    public static string Temp()
    {
        string dir = Path.Combine(Path.GetTempPath(), "helpers-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        return dir;
    }

    static string FindRoot(string dir)
    {
        while (!Directory.Exists(Path.Combine(dir, "stubs", "bin")))
            dir = Path.GetDirectoryName(dir.TrimEnd('/'));
        return dir;
    }

    public static string Built(string exe) => Path.Combine(AppContext.BaseDirectory, exe);

    // Runs one of the built programs beside this assembly and returns its exit code and output.
    public static (int ExitCode, string Output) Program(string exe, params string[] args)
    {
        var info = new ProcessStartInfo("mono", "\"" + Built(exe) + "\" " + string.Join(" ", Array.ConvertAll(args, a => "\"" + a + "\"")))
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
