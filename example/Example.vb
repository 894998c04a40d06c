' Example: what a user's program does with LanbeBexClass. The argument is the serial port's name or path.
Module Example
    Sub Main(ByVal args As String())
        Dim Stage As New LanbeBex.LanbeBexClass
        Dim PosLabel As New Label
        Stage.PortName = args(0)
        Stage.CurPosLabel = PosLabel
        ' ConnectTest also switches the controller to remote mode, so the motion calls below work
        ' even when the controller starts in local mode.
        Console.WriteLine("ConnectTest: " & Stage.ConnectTest())
        Console.WriteLine("Set_Model_controller: " & Stage.Set_Model_controller() & " (" & Stage.ControllerType.ToString & ")")
        ' Axis 0 stands for both axes here, each with its own speed.
        Console.WriteLine("SpeedW(0, 5, 10): " & Stage.SpeedW(0, 5, 10))
        ' The label text is read back after each move, since the move calls leave the position
        ' there.
        Console.WriteLine("ReturnOrigin(0): " & Stage.ReturnOrigin(0) & ", label " & PosLabel.Text)
        Console.WriteLine("MoveAbsolutelyW(0, 1000, -500): " & Stage.MoveAbsolutelyW(0, 1000, -500) & ", label " & PosLabel.Text)
        ' The unit code comes before the axis, so this moves axis 1 by -10.5 in unit 2, which the
        ' tests take to be micrometres.
        Console.WriteLine("MoveRelativityByUnit(2, 1, -10.5): " & Stage.MoveRelativityByUnit(2, 1, -10.5) & ", label " & PosLabel.Text)
        Console.WriteLine("GetPosition(1): " & Stage.GetPosition(1))
        Console.WriteLine("GetPosition(2): " & Stage.GetPosition(2))
        Console.WriteLine("PortClose: " & Stage.PortClose())
    End Sub
End Module
