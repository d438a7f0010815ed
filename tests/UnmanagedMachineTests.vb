Imports Xunit

Public Class UnmanagedMachineTests

    ''' <summary>
    ''' Start moves to End only on "stop"; any other message leaves the machine in Start.
    ''' </summary>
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
        ' Nothing is entered before the first message arrives.
        Assert.Empty(machine.Visited)
        machine.SendMessage("wait", Nothing)
        Assert.Equal(New String() {"Start"}, machine.Visited.ToArray())
        machine.SendMessage("stop", Nothing)
        ' MessageReady becomes true once the end state is reached.
        Assert.True(machine.MessageReady)
        Assert.Null(machine.LastException)

        ' Reset lets the next message enter Start again but does not clear Visited, so the list
        ' ends up with four names.
        machine.Reset()
        Assert.False(machine.MessageReady)
        machine.SendMessage("wait", Nothing)
        Dim failure As New TimeoutException
        ' With no OnException handler, the base handling ends the machine, which records End and
        ' keeps the exception.
        machine.SendException(failure)
        Assert.Same(failure, machine.LastException)
        Assert.Equal(New String() {"Start", "End", "Start", "End"}, machine.Visited.ToArray())
    End Sub

    <Fact>
    Public Sub TransitionToUnknownStateIsKeptAndEndsTheMachine()
        Dim machine As New DirectMachine(New TestState("Start", Nothing, Sub(s, m, src) s.MoveTo("Nowhere")), New TestState("End"))
        machine.SendMessage("go", Nothing)
        Assert.True(machine.MessageReady)
        Assert.Equal(StateException.GetResourceString("InvalidState"), machine.LastException.Message)

        ' The Nothing name is given during EnterState, before any message handling.
        Dim unnamed As New DirectMachine(New TestState("Start", Sub(s) s.MoveTo(Nothing)), New TestState("End"))
        unnamed.SendMessage("go", Nothing)
        Assert.True(unnamed.MessageReady)
        Assert.IsType(Of ArgumentNullException)(unnamed.LastException)
    End Sub

    <Fact>
    Public Sub AbortEndsARunningMachineAndIsIgnoredAfterTheEnd()
        Dim machine As DirectMachine = TwoStep()
        machine.SendMessage("wait", Nothing)
        machine.AbortStateMachine()
        Assert.True(machine.MessageReady)
        Assert.IsType(Of StateAbortException)(machine.LastException)

        ' Clearing LastException makes it visible that a second abort after the end sets nothing.
        machine.LastException = Nothing
        machine.AbortStateMachine()
        Assert.Null(machine.LastException)

        Dim received As Exception = Nothing
        Dim start As New TestState("Start") With {.OnException = Sub(s, ex) received = ex}
        ' With this flag, and a handler that swallows the abort without moving, the machine stays
        ' in Start and is not ended.
        Dim kept As New DirectMachine(StateMachineFlags.RaiseEndStateEventAfterSignal, start, New TestState("End"))
        kept.SendMessage("wait", Nothing)
        kept.AbortStateMachine()
        Assert.IsType(Of StateAbortException)(received)
        Assert.False(kept.MessageReady)
    End Sub

    <Fact>
    Public Sub ExceptionMessagesComeFromResourcesOrFallBackToTheKey()
        Assert.Equal("The state machine has already been started.", New StateException("MachineAlreadyStarted").Message)
        ' A key with no resource text becomes the message itself.
        Assert.Equal("no such key", New StateException("no such key").Message)
        Assert.Equal("The state is not valid: Lost", New StateInvalidException("Lost").Message)
    End Sub

End Class
