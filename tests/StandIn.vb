' Test helper: starts the controller stand-in of stubs/ behind socat on a fresh pseudo-terminal path,
' keeps the commands it receives, and stops it at the end.
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Path As String = "/tmp/fc-" & Guid.NewGuid().ToString("N")
    Public ReadOnly Received As New List(Of String)
    Public ReadOnly Stage As New LanbeBexClass
    Private ReadOnly Socat As Process

    Public Sub New(ParamArray Options As String())
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FcController.exe")
        Dim info As New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & Path & " ""EXEC:mono " & exe & " " & String.Join(" ", Options) & """")
        info.UseShellExecute = False
        info.RedirectStandardError = True
        Socat = Process.Start(info)
        AddHandler Socat.ErrorDataReceived, Sub(sender, e)
                                                 SyncLock Received
                                                     If e.Data IsNot Nothing Then Received.Add(e.Data)
                                                 End SyncLock
                                             End Sub
        Socat.BeginErrorReadLine()
        Dim until As Date = Now.AddSeconds(10)
        Do Until IO.File.Exists(Path) OrElse Now > until
            Threading.Thread.Sleep(20)
        Loop
        Stage.PortName = Path
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Stage.PortClose()
        Socat.Kill()
        Socat.WaitForExit()
        IO.File.Delete(Path)
    End Sub
End Class
