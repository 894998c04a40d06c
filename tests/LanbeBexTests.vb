' One test for each job of LanbeBexClass, each against its own controller stand-in (StandIn.vb).
Public Class LanbeBexTests
    <Fact>
    Public Sub ModelLimitsAcceptASpeedOnFC411AndRefuseItOnFC911()
        Using fc As New StandIn("REMOTE")
            Assert.True(fc.Stage.SGOpen())
            Assert.True(fc.Stage.Speed(1, 50))
            fc.Stage.ControllerType = LanbeBexClass.Controller_Type.FC_911
            ' Assert.Single counts one "D:1F50" in the log, so the refused call must send nothing
            ' rather than send it and fail.
            Assert.False(fc.Stage.Speed(1, 50))
            Assert.Single(fc.Received(), "D:1F50")
        End Using
    End Sub

    <Fact>
    Public Sub SetModelControllerTakesTheReportedModelAndRefusesAnUnknownOne()
        Using fc As New StandIn("FC-911", "REMOTE")
            Assert.True(fc.Stage.SGOpen())
            Assert.True(fc.Stage.Set_Model_controller())
            Assert.Equal(LanbeBexClass.Controller_Type.FC_911, fc.Stage.ControllerType)
            Assert.False(fc.Stage.Speed(1, 50))
        End Using
        ' XY-100 is no model the class knows, so Set_Model_controller must return False for it.
        Using fc As New StandIn("XY-100", "REMOTE")
            Assert.True(fc.Stage.SGOpen())
            Assert.False(fc.Stage.Set_Model_controller())
        End Using
    End Sub

    <Fact>
    Public Sub ConnectTestUsesTheDelimiterAndGivesUpAfterTimeout()
        Using fc As New StandIn("CR")
            fc.Stage.Delimiter = vbCr
            Assert.True(fc.Stage.ConnectTest())
        End Using
        ' The stand-in never sees the end of a command, so nothing answers.
        Using fc As New StandIn()
            fc.Stage.Delimiter = ";"
            ' Kept short so that the wait for an answer that never comes ends quickly.
            fc.Stage.Timeout = 500
            Assert.False(fc.Stage.ConnectTest())
        End Using
    End Sub

    <Fact>
    Public Sub ConnectTestSwitchesToRemoteAndWorksAfterPortClose()
        Using fc As New StandIn("LOCAL")
            Assert.True(fc.Stage.ConnectTest())
            Assert.True(fc.Stage.MoveRelativity(1, 100))
            Assert.Equal(100, fc.Stage.GetPosition(1))
            Assert.True(fc.Stage.PortClose())
            Assert.True(fc.Stage.ConnectTest())
            Assert.Equal(100, fc.Stage.GetPosition(1))
        End Using
    End Sub

    <Fact>
    Public Sub MoveAbsolutelyShowsTheTargetOnTheLabel()
        Using fc As New StandIn("REMOTE")
            Dim label As New Label
            fc.Stage.CurPosLabel = label
            Assert.True(fc.Stage.SGOpen())
            Assert.True(fc.Stage.MoveAbsolutely(1, 500))
            Assert.Equal("500", label.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GetPositionReadsEachAxis()
        Using fc As New StandIn("REMOTE")
            Assert.True(fc.Stage.ConnectTest())
            Assert.True(fc.Stage.MoveAbsolutelyW(0, 100, -300))
            Assert.Equal(100, fc.Stage.GetPosition(1))
            Assert.Equal(-300, fc.Stage.GetPosition(2))
        End Using
    End Sub

    <Fact>
    Public Sub ReturnOriginHomesBothAxes()
        Using fc As New StandIn("REMOTE")
            Assert.True(fc.Stage.ConnectTest())
            Assert.True(fc.Stage.MoveRelativityW(0, 700, 800))
            ' Axis 0 names both axes, and homing drives each of them back to 0 from 700 and 800.
            Assert.True(fc.Stage.ReturnOrigin(0))
            Assert.Equal(0, fc.Stage.GetPosition(1))
            Assert.Equal(0, fc.Stage.GetPosition(2))
        End Using
    End Sub

    <Fact>
    Public Sub RelativeMovesAddToThePosition()
        Using fc As New StandIn("REMOTE")
            Assert.True(fc.Stage.ConnectTest())
            Assert.True(fc.Stage.MoveRelativity(2, 300))
            Assert.True(fc.Stage.MoveRelativityW(0, 100, -50))
            ' -100 nm at 50 nm a pulse on the FC-411.
            Assert.True(fc.Stage.MoveRelativityByUnit(1, 1, -100))
            ' Axis 1 is 100 - 2 = 98, with -100 nm giving -2 pulses. Axis 2 is 300 - 50 = 250.
            Assert.Equal(98, fc.Stage.GetPosition(1))
            Assert.Equal(250, fc.Stage.GetPosition(2))
        End Using
    End Sub

    <Fact>
    Public Sub AbsoluteMovesGoToTheTarget()
        Using fc As New StandIn("REMOTE")
            Assert.True(fc.Stage.ConnectTest())
            Assert.True(fc.Stage.MoveAbsolutely(2, -300))
            Assert.Equal(-300, fc.Stage.GetPosition(2))
            Assert.True(fc.Stage.MoveAbsolutelyW(0, 100, 200))
            ' -1 um at 50 nm a pulse on the FC-411.
            Assert.True(fc.Stage.MoveAbsolutelyByUnit(2, 1, -1))
            ' The move is absolute, so axis 1 lands on -1000 nm / 50 = -20 whatever its earlier
            ' 100. The first argument is therefore the unit and the second the axis.
            Assert.Equal(-20, fc.Stage.GetPosition(1))
            Assert.Equal(200, fc.Stage.GetPosition(2))
        End Using
    End Sub

    <Fact>
    Public Sub ResetPositionAndReturnLogicalOriginOnBothAxes()
        Using fc As New StandIn("REMOTE")
            Assert.True(fc.Stage.ConnectTest())
            Assert.True(fc.Stage.MoveAbsolutelyW(0, 100, 200))
            ' Resetting sets the count to 0 at once, with no motion, so axis 2 reads 0 straight
            ' away.
            Assert.True(fc.Stage.ResetPosition(2))
            Assert.Equal(0, fc.Stage.GetPosition(2))
            ' Each call passes the axis's current position (100, then 30), and the test expects
            ' both axes to end at 0.
            Assert.True(fc.Stage.ReturnLogicalOrigin(1, 100))
            Assert.True(fc.Stage.MoveRelativity(2, 30))
            Assert.True(fc.Stage.ReturnLogicalOrigin(2, 30))
            Assert.Equal(0, fc.Stage.GetPosition(1))
            Assert.Equal(0, fc.Stage.GetPosition(2))
        End Using
    End Sub

    <Fact>
    Public Sub StopsHoldTheAxesAndTheEmergencyStopLatches()
        Using fc As New StandIn("REMOTE")
            Assert.True(fc.Stage.ConnectTest())
            ' Raw writes send no "!:" polls, so the motion has taken no step when the stop cancels
            ' it, and the axis stays at 0.
            Assert.True(fc.Stage.SGWrite("M:1+P300") AndAlso fc.Stage.SGWrite("G"))
            Assert.True(fc.Stage.StopStage(1))
            Assert.Equal(0, fc.Stage.GetPosition(1))
            Assert.True(fc.Stage.SGWrite("M:W+P300+P300") AndAlso fc.Stage.SGWrite("G"))
            Assert.True(fc.Stage.StopStage(0))
            Assert.Equal(0, fc.Stage.GetPosition(1))
            Assert.Equal(0, fc.Stage.GetPosition(2))

            Assert.True(fc.Stage.StopStageEmergency())
            Assert.True(fc.Stage.MoveAbsolutely(1, 500))
            Assert.Equal(0, fc.Stage.GetPosition(1))
            ' A reset answers NG while the emergency latch holds, and this must come back as
            ' False.
            Assert.False(fc.Stage.ResetPosition(1))
            Assert.True(fc.Stage.RemoveEmergency())
            Assert.True(fc.Stage.ResetPosition(1))
            Assert.True(fc.Stage.MoveAbsolutely(1, 500))
            Assert.Equal(500, fc.Stage.GetPosition(1))
        End Using
    End Sub

    <Fact>
    Public Sub JogMovesEachAxis()
        Using fc As New StandIn("REMOTE")
            Assert.True(fc.Stage.ConnectTest())
            ' A jog at speed n moves (n + 1) × 10 pulses: 40 for speed 3 forward.
            Assert.True(fc.Stage.Jog(1, True, 3))
            Assert.True(fc.Stage.Jog(2, False, 10))
            Assert.Equal(40, fc.Stage.GetPosition(1))
            Assert.Equal(-110, fc.Stage.GetPosition(2))
        End Using
    End Sub

    <Fact>
    Public Sub SpeedsAreSentAndOneOutOfRangeIsRefused()
        Using fc As New StandIn("REMOTE")
            Assert.True(fc.Stage.ConnectTest())
            Assert.True(fc.Stage.Speed(2, 5))
            Assert.True(fc.Stage.SpeedW(0, 5, 10))
            Assert.True(fc.Stage.SpeedByUnit(2, 1, 0.5))
            Assert.False(fc.Stage.Speed(1, 500))
            Dim sent As String() = fc.Received()
            Assert.Contains("D:2F5", sent)
            Assert.Contains("D:WF5F10", sent)
            ' "D:1U0.5" also starts with "D:1", which is why the check below looks for "D:1F" and
            ' not "D:1".
            Assert.Contains("D:1U0.5", sent)
            Assert.DoesNotContain(sent, Function(c) c.StartsWith("D:1F"))
        End Using
    End Sub

    <Fact>
    Public Sub StatusQueriesReadTheirAnswers()
        Using fc As New StandIn("REMOTE")
            fc.Stage.CurPosLabel = New Label
            Assert.True(fc.Stage.ConnectTest())
            Assert.True(fc.Stage.MoveAbsolutely(1, 100))
            ' Both status queries must leave the position as it was, at 100.
            Assert.True(fc.Stage.StatusQ())
            Assert.Equal(100, fc.Stage.GetPosition(1))
            Assert.True(fc.Stage.Status2())
            Assert.Equal(100, fc.Stage.GetPosition(1))
        End Using
    End Sub

    <Fact>
    Public Sub RawCommandsWriteAndRead()
        Using fc As New StandIn("REMOTE")
            Dim S As String = Nothing
            Assert.True(fc.Stage.SGOpen())
            Assert.True(fc.Stage.SGWrite("Q:"))
            Assert.True(fc.Stage.SGRead(S))
            Assert.Equal("        0,        0,R", S)
        End Using
    End Sub

    <Fact>
    Public Sub AMoveOnAnAxisOutOfRangeSendsNothing()
        Using fc As New StandIn("REMOTE")
            Assert.True(fc.Stage.SGOpen())
            Assert.False(fc.Stage.MoveAbsolutely(3, 100))
            ' Received() itself adds "MODEL:" to the log, which neither condition matches.
            Assert.DoesNotContain(fc.Received(), Function(c) c.StartsWith("A:") OrElse c = "G")
        End Using
    End Sub
End Class
