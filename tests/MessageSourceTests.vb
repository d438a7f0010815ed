Imports Xunit

Public Class MessageSourceTests

    <Fact>
    Public Sub OneShotAutoDisposeAlarmDeliversItsMessage()
        Dim alarm As New AlarmMessageSource(TimeSpan.FromMilliseconds(50), TimeSpan.Zero, MessageSourceFlags.OneShot Or MessageSourceFlags.AutoDispose)
        Dim machine As PooledMachine = PooledMachine.Collect(alarm, 1)
        Assert.Equal(New Object() {True}, machine.Messages.ToArray())
        Assert.Null(machine.LastException)
    End Sub

End Class
