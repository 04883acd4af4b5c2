' Each program runs in its own mono process, as the installer runs it, with the stand-ins of stubs/
' on LD_LIBRARY_PATH, and kernel32's preloaded: Mono's own configuration sends kernel32.dll to the
' runtime itself, where a preloaded library's functions are found.
Module Run
    ReadOnly Libs As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../../stubs/lib"))

    Function Temp() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    End Function

    Function Program(exe As String, ParamArray args As String()) As String
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppContext.BaseDirectory, exe) & """" & String.Concat(args.Select(Function(a) " """ & a & """"))) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True
        }
        info.EnvironmentVariables("LD_LIBRARY_PATH") = Libs
        info.EnvironmentVariables("LD_PRELOAD") = Path.Combine(Libs, "libkernel32.so")
        Using process As Process = Process.Start(info)
            Dim output As String = process.StandardOutput.ReadToEnd()
            Assert.True(process.WaitForExit(60000), exe & " did not end")
            Return output
        End Using
    End Function
End Module
