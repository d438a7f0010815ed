Imports System.Threading
Imports Xunit

Public Class PooledMachineTests

    Private Shared Function Wait(ByVal handle As WaitHandle) As Boolean
        Return handle.WaitOne(10000)
    End Function

    <Fact>
    Public Sub RunsOnPoolThreadThroughMessagesToEndState()
        Dim source As New ManualMessageSource
        Dim threads As New List(Of String)
        ' The machine is declared first so the state lambdas can refer to it.
        Dim machine As PooledMachine = Nothing
        ' Idle sets the source on entry. "wait" stays in Idle, "go" moves to Working, and "finish"
        ' moves to Done.
        machine = New PooledMachine(
            New TestState("Idle", Sub(s) CType(s.Owner, StateMachine).ActiveMessageSource = source,
                          Sub(s, m, src)
                              machine.Messages.Add(m)
                              threads.Add(Thread.CurrentThread.Name)
                              If CStr(m) = "go" Then s.MoveTo("Working")
                          End Sub),
            New TestState("Working", Nothing, Sub(s, m, src)
                                                  machine.Messages.Add(m)
                                                  s.MoveTo("Done")
                                              End Sub),
            New TestState("Done"))
        ' The signal and MessageReady are read before Start. The machine is itself a message
        ' source, and it reports ready only once it has ended.
        Dim signal As WaitHandle = machine.MessageReadySignal
        Dim reported As Boolean = machine.MessageReady

        machine.Start()
        source.SendMessage("wait")
        source.SendMessage("go")
        source.SendMessage("finish")

        Assert.True(Wait(machine.Ended))
        Assert.True(Wait(signal))
        Assert.False(reported)
        Assert.True(machine.MessageReady)
        Assert.Equal(New Object() {"wait", "go", "finish"}, machine.Messages.ToArray())
        Assert.Equal(New String() {"Idle", "Working", "Done"}, machine.Visited.ToArray())
        ' Messages are handled on a thread named "StateCoder thread", not the test's thread.
        Assert.Equal("StateCoder thread", threads(0))
    End Sub

    <Fact>
    Public Sub RefusesSecondStartMissingSourceAndBadStateTables()
        Dim source As New ManualMessageSource
        Dim machine As PooledMachine = PooledMachine.OnSource(source, 1)
        machine.Start()
        ' A running machine refuses a second Start.
        Refused("MachineAlreadyStarted", Sub() machine.Start())
        source.SendMessage(1)
        Assert.True(Wait(machine.Ended))

        Dim silent As New PooledMachine(New TestState("Idle"), New TestState("Done"))
        ' Starting a machine whose initial state sets no message source is refused.
        Refused("MissingMessageSource", Sub() silent.Start())

        ' Construction refuses an empty state list, a single state that would be both initial and
        ' end state, and duplicate state names.
        Refused("IllegalParameterValue", Function() New PooledMachine())
        Refused("InitialAndEndMatch", Function() New PooledMachine(New TestState("Only")))
        Refused("DuplicateStateName", Function() New PooledMachine(New TestState("A"), New TestState("A"), New TestState("B")))
    End Sub

    <Fact>
    Public Sub ExceptionInEnterStateIsKeptAndEndsTheMachine()
        ' The exception thrown on entry is kept as LastException, and the machine still moves on
        ' to Done.
        Dim machine As New PooledMachine(New TestState("Idle", Sub(s) Throw New InvalidOperationException("no entry")), New TestState("Done"))
        machine.Start()
        Assert.True(Wait(machine.Ended))
        Assert.Equal("no entry", machine.LastException.Message)
        Assert.Equal(New String() {"Idle", "Done"}, machine.Visited.ToArray())
    End Sub

    <Fact>
    Public Sub AbortArrivesOnItsThreadAndForcesTheEnd()
        Dim received As Exception = Nothing
        Dim threadName As String = Nothing
        ' With ForceEndStateOnAbort the machine ends after the abort, even though the exception
        ' handler never moves to Done itself.
        Dim machine As PooledMachine = PooledMachine.OnSource(New ManualMessageSource, 1, StateMachineFlags.ForceEndStateOnAbort)
        machine.Waiting.OnException = Sub(s, ex)
                                          received = ex
                                          threadName = Thread.CurrentThread.Name
                                      End Sub
        machine.Start()
        machine.AbortStateMachine()
        Assert.True(Wait(machine.Ended))
        Assert.IsType(Of StateAbortException)(received)
        Assert.Equal("StateCoder thread", threadName)
    End Sub

    <Fact>
    Public Sub ResetMachineRunsAgain()
        Dim source As New ManualMessageSource
        Dim machine As PooledMachine = PooledMachine.OnSource(source, 1)
        Dim signal As WaitHandle = machine.MessageReadySignal
        ' Message 1 is sent before Start and is still handled in the first run.
        source.SendMessage(1)
        machine.Start()
        Assert.True(Wait(signal))

        ' Reset clears the ready signal and MessageReady but keeps Visited, which therefore shows
        ' both runs. Ended and Messages are cleared by the test itself.
        machine.Reset()
        machine.Ended.Reset()
        machine.Messages.Clear()
        Assert.False(machine.MessageReady)
        Assert.False(signal.WaitOne(0))
        machine.Start()
        source.SendMessage(2)
        Assert.True(Wait(machine.Ended))
        Assert.Equal(New Object() {2}, machine.Messages.ToArray())
        Assert.Equal(New String() {"Waiting", "Done", "Waiting", "Done"}, machine.Visited.ToArray())
    End Sub

    <Fact>
    Public Sub SourceWithoutMessageTimesOutNamingIt()
        ' The source expires after 100 ms without a message. The handler must move to Done, or the
        ' timeout would keep arriving.
        Dim source As New ManualMessageSource With {.WaitExpiration = Now.AddMilliseconds(100)}
        Dim received As Exception = Nothing
        Dim machine As PooledMachine = PooledMachine.OnSource(source, 1)
        machine.Waiting.OnException = Sub(s, ex)
                                          received = ex
                                          s.MoveTo("Done")
                                      End Sub
        machine.Start()
        Assert.True(Wait(machine.Ended))
        Assert.Same(source, Assert.IsType(Of StateTimeoutException)(received).MessageSource)
    End Sub

    <Fact>
    Public Sub MachineWaitsOnAnotherUntilItEnds()
        Dim source As New ManualMessageSource
        Dim other As PooledMachine = PooledMachine.OnSource(source, 1)
        other.Start()
        ' This machine uses the other machine as its source, so its message comes only once the
        ' other has ended.
        Dim machine As PooledMachine = PooledMachine.OnSource(other, 1)
        Dim otherEndedFirst As Boolean
        machine.Waiting.OnMessage = Sub(s, m, src)
                                        otherEndedFirst = src Is other AndAlso other.MessageReady
                                        s.MoveTo("Done")
                                    End Sub
        machine.Start()
        ' The pause shows that nothing is ready before the other machine ends.
        Thread.Sleep(100)
        Assert.False(machine.MessageReady)
        source.SendMessage(1)
        Assert.True(Wait(machine.Ended))
        Assert.True(otherEndedFirst)
    End Sub

    <Fact>
    Public Sub PoolSettingsDecideTheThreads()
        Dim sources As New List(Of ManualMessageSource)
        Dim machines As New List(Of PooledMachine)
        Dim start = Sub(flags As StateMachineFlags)
                        Dim source As New ManualMessageSource
                        Dim machine As PooledMachine = PooledMachine.OnSource(source, 1, flags)
                        machine.Start()
                        sources.Add(source)
                        machines.Add(machine)
                    End Sub
        Try
            ' A pool of one thread with a threshold of one: the first three machines are expected
            ' to share that thread.
            StateManager.MaxThreadPoolSize = 1
            StateManager.MachinesPerThreadThreshold = 1
            start(StateMachineFlags.None)
            start(StateMachineFlags.None)
            start(StateMachineFlags.None)
            ' Raising the pool size to 2 lets the fourth machine get a new thread.
            ' CreateInNewThread gives the fifth its own, so the last three ids are distinct.
            StateManager.MaxThreadPoolSize = 2
            start(StateMachineFlags.None)
            start(StateMachineFlags.CreateInNewThread)
            For Each source As ManualMessageSource In sources
                source.SendMessage(1)
            Next
            For Each machine As PooledMachine In machines
                Assert.True(Wait(machine.Ended))
            Next
        Finally
            ' These values are restored so later tests see them, and the test checks below that 4
            ' survives the refused settings.
            StateManager.MaxThreadPoolSize = 4
            StateManager.MachinesPerThreadThreshold = 8
        End Try
        Dim ids As List(Of Integer) = machines.Select(Function(m) m.Threads(0)).ToList()
        Assert.Equal(ids(0), ids(1))
        Assert.Equal(ids(0), ids(2))
        Assert.Equal(3, ids.Skip(2).Distinct().Count())

        ' The pool size is accepted from 1 to 200 and the threshold from 1 up. A refused value
        ' leaves the setting unchanged.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() StateManager.MaxThreadPoolSize = 0)
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() StateManager.MaxThreadPoolSize = 201)
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() StateManager.MachinesPerThreadThreshold = 0)
        Assert.Equal(4, StateManager.MaxThreadPoolSize)

        ' There are 65 sources, one more than the 64 handles WaitHandle.WaitAny accepts, yet the
        ' last source's message is expected to arrive.
        Dim many() As IMessageSource = Enumerable.Range(0, 65).Select(Function(i) CType(New ManualMessageSource, IMessageSource)).ToArray()
        Dim crowded As PooledMachine = PooledMachine.OnSource(many(0), 1)
        ' All 65 sources are swapped in on entering Waiting.
        crowded.Waiting.OnEnter = Sub(s) crowded.ActiveMessageSources = many
        crowded.Start()
        Thread.Sleep(100)
        CType(many(64), ManualMessageSource).SendMessage(1)
        Assert.True(Wait(crowded.Ended))
    End Sub

End Class
