' Test helper: starts the controller stand-in of stubs/ behind socat on a fresh pseudo-terminal path,
' gives a LanbeBexClass set to that path, and stops both at the end.
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Path As String = "/tmp/fc-" & Guid.NewGuid().ToString("N")
    Public ReadOnly Stage As New LanbeBexClass
    Private ReadOnly Socat As Process

    Public Sub New(ParamArray Options As String())
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FcController.exe")
        Dim info As New ProcessStartInfo("bash", "-c ""exec socat pty,raw,echo=0,link=" & Path & " 'EXEC:mono " & exe & " " & String.Join(" ", Options) & "' 2>" & Path & ".log""")
        info.UseShellExecute = False
        Socat = Process.Start(info)
        Dim until As Date = Now.AddSeconds(10)
        Do Until IO.File.Exists(Path) OrElse Now > until
            Threading.Thread.Sleep(20)
        Loop
        Stage.PortName = Path
    End Sub

    ' The commands the stand-in has received, after a round trip through the open port, so that every
    ' command written before has reached it.
    Public Function Received() As String()
        Dim S As String = Nothing
        Stage.SGWrite("MODEL:")
        Stage.SGRead(S)
        Return IO.File.ReadAllLines(Path & ".log")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Stage.PortClose()
        Socat.Kill()
        Socat.WaitForExit()
        IO.File.Delete(Path)
        IO.File.Delete(Path & ".log")
    End Sub
End Class
