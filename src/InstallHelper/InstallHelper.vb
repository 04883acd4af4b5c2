' Downloads a file named on the command line in the background and lets another window poll its
' state through registered window messages. Load registers three message ids, and Shown reads the
' URL and target path and starts an asynchronous download. The WebClient callbacks update a shared
' progress value and error text, which WndProc returns on request; the third message cancels the
' download and closes the form. Progress runs from 0 to 100, with 101 meaning finished and -1
' meaning failed.
Namespace InstallHelper
Public Class InstallHelper
    <System.Runtime.InteropServices.DllImport("user32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto)>
    Public Shared Function RegisterWindowMessage(ByVal lpString As String) As UInt32
    End Function
    Declare Auto Function GlobalAddAtom Lib "kernel32.dll" (ByVal lpString As String) As UInt16
    Dim WM_REQUESTPROGRESS As Long
    Dim WM_REQUESTMESSAGE As Long
    Dim WM_REQUESTSHUTDOWN As Long
    Dim DownloadProgress As Long
    Dim ErrorMsg As String
    Dim Inet As New System.Net.WebClient

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' RegisterWindowMessage returns the same id for the same string in every process, so a
        ' caller registering these names gets matching ids.
        WM_REQUESTPROGRESS = RegisterWindowMessage("WM_OHREQUESTPROGRESS")
        WM_REQUESTMESSAGE = RegisterWindowMessage("WM_OHREQUESTMESSAGE")
        WM_REQUESTSHUTDOWN = RegisterWindowMessage("WM_OHREQUESTSHUTDOWN")

    End Sub

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Dim args As String() = System.Environment.GetCommandLineArgs()

        ' GetCommandLineArgs puts the program path at index 0, so exactly two user arguments give
        ' UBound 2.
        If UBound(args) = 2 Then
            AddHandler Inet.DownloadFileCompleted, AddressOf DownloadCompleteCallback
            AddHandler Inet.DownloadProgressChanged, AddressOf DownloadProgressCallback

            ' Appending the tick count makes each request URL differ, so a cache is less likely to
            ' serve an older copy.
            Dim NewURI As New Uri(args(1) & "?x=" & Environment.TickCount)
            Dim Newfilename As String = args(2)

            Try
                Inet.DownloadFileAsync(NewURI, Newfilename)
            Catch ex As Exception
                DownloadProgress = -1
                ErrorMsg = ex.Message
                If ex.InnerException IsNot Nothing Then
                    ErrorMsg += vbNewLine + ex.InnerException.Message
                End If
            End Try
        Else
            DownloadProgress = -1
            ErrorMsg = "Invalid command line parameters"
        End If

    End Sub

    Public Sub DownloadProgressCallback(sender As Object, e As Net.DownloadProgressChangedEventArgs)
        DownloadProgress = e.ProgressPercentage
    End Sub

    Public Sub DownloadCompleteCallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        If e.Cancelled = False AndAlso e.Error Is Nothing Then
            ' 101 lies beyond any percentage, so a poller can tell a finished download from one
            ' still at 100 percent.
            DownloadProgress = 101
        Else
            DownloadProgress = -1
            ErrorMsg = e.Error.Message
            If e.Error.InnerException IsNot Nothing Then
                ErrorMsg += vbNewLine + e.Error.InnerException.Message
            End If
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef ThisMessage As Message)
        If ThisMessage.Msg = WM_REQUESTPROGRESS Then
            ' The state is the message's return value, for example 42 while downloading.
            ThisMessage.Result = DownloadProgress
        ElseIf ThisMessage.Msg = WM_REQUESTMESSAGE Then
            ' Text can't travel in a message result, so the error goes into the global atom table
            ' and the atom number is returned for the caller to look up.
            ThisMessage.Result = GlobalAddAtom(ErrorMsg)
        ElseIf ThisMessage.Msg = WM_REQUESTSHUTDOWN Then
            Inet.CancelAsync()
            Me.Close()
        Else
            MyBase.WndProc(ThisMessage)
        End If
    End Sub
End Class
End Namespace
