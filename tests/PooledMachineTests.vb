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
        Dim machine As PooledMachine = Nothing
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
        Assert.Equal("StateCoder thread", threads(0))
    End Sub

End Class
