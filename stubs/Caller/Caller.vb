' Stand-in for the installer that calls the download helper window. Started as
' "Caller.exe URL TARGET", it opens the real InstallHelper form in this process (Form1_Shown reads
' this process's command line), asks progress on a timer until 101 or -1, asks the message after -1
' and reads the atom's name, then asks shutdown. It prints each answer and ends when the window closes.
Module Caller
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Function RegisterWindowMessage(ByVal lpString As String) As UInt32
    End Function
    Declare Auto Function GlobalGetAtomName Lib "kernel32.dll" (ByVal nAtom As UInt16, ByVal lpBuffer As StringBuilder, ByVal nSize As Integer) As UInt32

    <STAThread>
    Sub Main()
        Dim window As New InstallHelper.InstallHelper()
        Dim WM_REQUESTPROGRESS As Integer = RegisterWindowMessage("WM_OHREQUESTPROGRESS")
        Dim WM_REQUESTMESSAGE As Integer = RegisterWindowMessage("WM_OHREQUESTMESSAGE")
        Dim WM_REQUESTSHUTDOWN As Integer = RegisterWindowMessage("WM_OHREQUESTSHUTDOWN")
        Dim Poll As New Timer With {.Interval = 100}

        AddHandler Poll.Tick,
            Sub()
                Dim progress As Integer = Ask(window, WM_REQUESTPROGRESS)
                Console.WriteLine("progress: " & progress)
                If progress = 101 OrElse progress = -1 Then
                    Poll.Stop()
                    If progress = -1 Then
                        Dim atom As Integer = Ask(window, WM_REQUESTMESSAGE)
                        Dim text As New StringBuilder(256)
                        GlobalGetAtomName(CUShort(atom), text, text.Capacity)
                        Console.WriteLine("message: " & text.ToString())
                    End If
                    Console.WriteLine("shutdown")
                    Ask(window, WM_REQUESTSHUTDOWN)
                End If
            End Sub
        AddHandler window.Shown, Sub() Poll.Start()

        Application.Run(window)
        Console.WriteLine("closed")
    End Sub

    ' Sends a message to the window as Windows would deliver it, and returns its answer.
    Function Ask(window As Form, msg As Integer) As Integer
        Dim m As Message = Message.Create(window.Handle, msg, IntPtr.Zero, IntPtr.Zero)
        window.WindowTarget.OnMessage(m)
        Return m.Result.ToInt32()
    End Function
End Module
