' The download helper window, driven by the stand-in of the installer that calls it.
Public Class DownloadTests
    ' Answers the first request on 127.0.0.1 and gives its URL.
    Shared Function Serve(status As Integer, body As Byte()) As String
        Dim listener As New HttpListener()
        ' Random.Next excludes its upper bound, so the port lies in 20000 to 59999, which makes a
        ' clash with another listener less likely.
        Dim url As String = "http://127.0.0.1:" & New Random().Next(20000, 60000) & "/"
        listener.Prefixes.Add(url)
        listener.Start()
        ' The callback answers a single request and then closes the listener, so any later request
        ' finds no server.
        listener.BeginGetContext(
            Sub(result)
                Dim response As HttpListenerResponse = listener.EndGetContext(result).Response
                response.StatusCode = status
                ' Setting the length before writing sends the body with a fixed size rather than
                ' chunked.
                response.ContentLength64 = body.Length
                response.OutputStream.Write(body, 0, body.Length)
                response.Close()
                listener.Close()
            End Sub, Nothing)
        ' The listener accepts any path under its prefix, so the file name only shapes the URL.
        Return url & "setup.bin"
    End Function

    <Fact>
    Public Sub DownloadLandsWholeAnswers101AndShutdownEndsTheProgram()
        ' VB array bounds are inclusive, so this is 2,000,001 bytes, and seed 7 makes them the
        ' same each run.
        Dim body(2000000) As Byte
        Call New Random(7).NextBytes(body)
        Dim target As String = Path.Combine(Temp(), "setup.bin")

        Dim output As String = Program("Caller.exe", Serve(200, body), target)

        ' Only the tail is checked, because how many progress lines come first depends on timing.
        Assert.EndsWith("progress: 101" & vbLf & "shutdown" & vbLf & "closed" & vbLf, output)
        Assert.Equal(body, File.ReadAllBytes(target))
    End Sub

    <Fact>
    Public Sub FailedDownloadAnswersMinusOneAndTheServersError()
        Dim output As String = Program("Caller.exe", Serve(404, {}), Path.Combine(Temp(), "setup.bin"))

        Assert.EndsWith("progress: -1" & vbLf & "message: The remote server returned an error: (404) Not Found." & vbLf & "shutdown" & vbLf & "closed" & vbLf, output)
    End Sub

    <Fact>
    Public Sub WrongArgumentCountAnswersMinusOneAndInvalidParameters()
        ' A single argument, where URL and target are both expected.
        Dim output As String = Program("Caller.exe", "http://127.0.0.1:1/setup.bin")

        Assert.EndsWith("progress: -1" & vbLf & "message: Invalid command line parameters" & vbLf & "shutdown" & vbLf & "closed" & vbLf, output)
    End Sub
End Class
