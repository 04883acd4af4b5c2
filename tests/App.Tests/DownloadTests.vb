' The download helper window, driven by the stand-in of the installer that calls it.
Public Class DownloadTests
    ' Serves one answer on 127.0.0.1 to the first request, and gives the URL it serves.
    Shared Function Serve(status As Integer, body As Byte()) As String
        Dim listener As New HttpListener()
        Dim port As Integer = New Random().Next(20000, 60000)
        Dim url As String = "http://127.0.0.1:" & port & "/setup.bin"
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        listener.BeginGetContext(
            Sub(result)
                Dim context As HttpListenerContext = listener.EndGetContext(result)
                context.Response.StatusCode = status
                context.Response.ContentLength64 = body.Length
                context.Response.OutputStream.Write(body, 0, body.Length)
                context.Response.Close()
                listener.Close()
            End Sub, Nothing)
        Return url
    End Function

    <Fact>
    Public Sub DownloadLandsWholeAnswers101AndShutdownEndsTheProgram()
        Dim body(2000000) As Byte
        Call New Random(7).NextBytes(body)
        Dim target As String = Path.Combine(Temp(), "setup.bin")

        Dim output As String = Program("Caller.exe", Serve(200, body), target)

        Assert.Contains("progress: 101" & vbLf & "shutdown" & vbLf & "closed", output)
        Assert.DoesNotContain("message:", output)
        Assert.Equal(body, File.ReadAllBytes(target))
    End Sub

    <Fact>
    Public Sub FailedDownloadAnswersMinusOneWithTheServersError()
        Dim output As String = Program("Caller.exe", Serve(404, New Byte() {}), Path.Combine(Temp(), "setup.bin"))

        Assert.Contains("progress: -1" & vbLf & "message: The remote server returned an error: (404) Not Found." & vbLf & "shutdown" & vbLf & "closed", output)
    End Sub

    <Fact>
    Public Sub WrongArgumentCountAnswersMinusOneWithInvalidParameters()
        Dim output As String = Program("Caller.exe", "http://127.0.0.1:1/setup.bin")

        Assert.Contains("progress: -1" & vbLf & "message: Invalid command line parameters" & vbLf & "shutdown" & vbLf & "closed", output)
    End Sub
End Class
