' The programs are started as the installer starts them: each in its own mono process, with the
' stand-ins of stubs/ found through LD_LIBRARY_PATH (and LD_PRELOAD for kernel32: Mono's own
' configuration sends kernel32.dll to the runtime itself, where a preloaded library is found).
Module Run
    Public ReadOnly Root As String = FindRoot(AppContext.BaseDirectory)

    Function FindRoot(dir As String) As String
        Do Until Directory.Exists(Path.Combine(dir, "stubs", "lib"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    Function Temp() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "app-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' Runs one of the built programs beside this assembly and returns its output.
    Function Program(exe As String, ParamArray args As String()) As String
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppContext.BaseDirectory, exe) & """ " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }
        info.EnvironmentVariables("LD_LIBRARY_PATH") = Path.Combine(Root, "stubs", "lib")
        info.EnvironmentVariables("LD_PRELOAD") = Path.Combine(Root, "stubs", "lib", "libkernel32.so")
        Using process As Process = Process.Start(info)
            Dim errors = process.StandardError.ReadToEndAsync()
            Dim output As String = process.StandardOutput.ReadToEnd()
            Assert.True(process.WaitForExit(60000), exe & " did not end")
            Return output & errors.Result
        End Using
    End Function
End Module
