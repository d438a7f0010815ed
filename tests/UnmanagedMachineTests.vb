Imports Xunit

Public Class UnmanagedMachineTests

    Private Shared Function TwoStep() As DirectMachine
        Dim machine As DirectMachine = Nothing
        machine = New DirectMachine(
            New TestState("Start", Nothing, Sub(s, m, src) If CStr(m) = "stop" Then s.MoveTo("End")),
            New TestState("End"))
        Return machine
    End Function

    <Fact>
    Public Sub FirstMessageEntersInitialStateAndResetRunsAgain()
        Dim machine As DirectMachine = TwoStep()
        Assert.Empty(machine.Visited)
        machine.SendMessage("wait", Nothing)
        Assert.Equal(New String() {"Start"}, machine.Visited.ToArray())
        machine.SendMessage("stop", Nothing)
        Assert.True(machine.MessageReady)

        machine.Reset()
        Assert.False(machine.MessageReady)
        machine.SendMessage("stop", Nothing)
        Assert.Equal(New String() {"Start", "End", "Start", "End"}, machine.Visited.ToArray())
    End Sub

End Class
