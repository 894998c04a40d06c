Public Class LanbeBexTests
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
End Class
