Imports System.IO
Imports System.Threading
Imports Xunit

Public Class MessageSourceTests

    ''' <summary>A stream whose reads take a while, so that a read is still outstanding.</summary>
    Private Class SlowStream
        Inherits MemoryStream
        Public Sub New(ByVal data() As Byte)
            MyBase.New(data, True)
        End Sub
        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            ' The delay keeps the first read outstanding while the test tries a second BeginRead.
            Thread.Sleep(100)
            Return MyBase.Read(buffer, offset, count)
        End Function
    End Class

    ''' <summary>A stream that completes each operation synchronously and, as streams do, calls
    ''' the callback itself; a second End call fails.</summary>
    Private Class SyncStream
        Inherits MemoryStream
        Implements IAsyncResult
        ''' <summary>
        ''' -1 means no finished operation is waiting to be ended. EndRead resets to it, which is
        ''' how a second End call is detected.
        ''' </summary>
        Private m_Count As Integer = -1
        Public Overrides Function BeginRead(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
            m_Count = Read(buffer, offset, count)
            ' The callback runs before BeginRead returns, as a synchronously completed operation
            ' does.
            callback(Me)
            Return Me
        End Function
        Public Overrides Function EndRead(ByVal ar As IAsyncResult) As Integer
            If m_Count < 0 Then Throw New InvalidOperationException("ended twice")
            EndRead = m_Count
            m_Count = -1
        End Function
        Public Overrides Function BeginWrite(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
            Write(buffer, offset, count)
            ' A zero-byte read after the write sets m_Count to 0 and fires the callback, so
            ' EndWrite's EndRead has one operation to end.
            Return BeginRead(New Byte() {}, 0, 0, callback, state)
        End Function
        Public Overrides Sub EndWrite(ByVal ar As IAsyncResult)
            EndRead(ar)
        End Sub
        Public ReadOnly Property IsCompleted As Boolean = True Implements IAsyncResult.IsCompleted
        ''' <summary>
        ''' The handle starts signalled because every operation has finished by the time BeginRead
        ''' returns.
        ''' </summary>
        Public ReadOnly Property AsyncWaitHandle As WaitHandle = New ManualResetEvent(True) Implements IAsyncResult.AsyncWaitHandle
        Public ReadOnly Property AsyncState As Object Implements IAsyncResult.AsyncState
        Public ReadOnly Property CompletedSynchronously As Boolean = True Implements IAsyncResult.CompletedSynchronously
    End Class

    <Fact>
    Public Sub ManualMessagesFromAnotherThreadArriveInOrder()
        Dim source As New ManualMessageSource
        Dim machine As PooledMachine = PooledMachine.OnSource(source, 50)
        machine.Start()
        Dim sender As New Thread(Sub()
                                     For i As Integer = 1 To 50
                                         ' Messages are sent from a thread other than the
                                         ' machine's, and the test expects all 50 in sending
                                         ' order.
                                         source.SendMessage(i)
                                     Next
                                 End Sub)
        sender.Start()
        Assert.True(machine.Ended.WaitOne(10000))
        Assert.Equal(Enumerable.Range(1, 50).Cast(Of Object)(), machine.Messages)
        ' Nothing cannot be sent as a manual message.
        Refused("IllegalParameterValue", Sub() source.SendMessage(Nothing))
    End Sub

    <Fact>
    Public Sub ChangedAlarmRepeats()
        ' The alarm is first due in an hour and does not repeat. Change makes it fire every 20 ms,
        ' so three True messages arrive soon.
        Dim alarm As New AlarmMessageSource(TimeSpan.FromHours(1), TimeSpan.Zero)
        alarm.Change(TimeSpan.FromMilliseconds(20), TimeSpan.FromMilliseconds(20))
        Dim machine As PooledMachine = PooledMachine.Collect(alarm, 3)
        alarm.Dispose()
        Assert.Equal(New Object() {True, True, True}, machine.Messages.ToArray())
    End Sub

    <Fact>
    Public Sub OneShotAutoDisposeAlarmDeliversItsMessage()
        ' The one-shot alarm is taken out and disposed before delivery, yet its True message still
        ' arrives and no exception is recorded.
        Dim alarm As New AlarmMessageSource(TimeSpan.FromMilliseconds(50), TimeSpan.Zero, MessageSourceFlags.OneShot Or MessageSourceFlags.AutoDispose)
        Dim machine As PooledMachine = PooledMachine.Collect(alarm, 1)
        Assert.Equal(New Object() {True}, machine.Messages.ToArray())
        Assert.Null(machine.LastException)

        Dim manual As New ManualMessageSource
        Dim again As PooledMachine = PooledMachine.OnSource(manual, 2)
        ' Entering Waiting replaces the sources with the manual source plus a new one-shot alarm
        ' due in 200 ms.
        again.Waiting.OnEnter = Sub(s) again.ActiveMessageSources = New IMessageSource() {manual, New AlarmMessageSource(TimeSpan.FromMilliseconds(200), TimeSpan.Zero, MessageSourceFlags.OneShot Or MessageSourceFlags.AutoDispose)}
        again.Waiting.OnMessage = Sub(s, m, src)
                                      again.Messages.Add(m)
                                      ' Reassigning the current array must keep the pending alarm,
                                      ' whose True is expected as the second message.
                                      If src Is manual Then again.ActiveMessageSources = again.ActiveMessageSources Else s.MoveTo("Done")
                                  End Sub
        again.Start()
        manual.SendMessage("again")
        Assert.True(again.Ended.WaitOne(10000))
        Assert.Equal(New Object() {"again", True}, again.Messages.ToArray())
    End Sub

    <Fact>
    Public Sub ProcessSourceGivesTheExitedProcess()
        ' The message is the exited Process, so its exit code, 3 here, can be read.
        Dim started As PooledMachine = PooledMachine.Collect(New ProcessMessageSource("/bin/sh", "-c ""sleep 0.2; exit 3"""), 1)
        Assert.Equal(3, CType(started.Messages(0), Process).ExitCode)

        Dim child As Process = Process.Start("sleep", "0.2")
        ' Attaching by id to a running child delivers the same process once it has exited.
        Dim attached As PooledMachine = PooledMachine.Collect(New ProcessMessageSource(child.Id), 1)
        Assert.Equal(child.Id, CType(attached.Messages(0), Process).Id)
        Assert.True(child.HasExited)

        ' A process id that names no running process is refused.
        Refused("InvalidProcessId", Function() New ProcessMessageSource(Integer.MaxValue))
    End Sub

    <Fact>
    Public Sub AsyncResultSourceGivesTheCompletedResult()
        Dim work As Func(Of Integer) = Function()
                                           Thread.Sleep(100)
                                           Return 42
                                       End Function
        ' The source's callback is passed to BeginInvoke. The message is the IAsyncResult itself,
        ' and EndInvoke still returns 42 afterwards.
        Dim result As IAsyncResult = work.BeginInvoke(AsyncResultMessageSource.GetAsyncCallbackFunction(), Nothing)
        Dim machine As PooledMachine = PooledMachine.Collect(New AsyncResultMessageSource(result), 1)
        Assert.Same(result, machine.Messages(0))
        Assert.Equal(42, work.EndInvoke(result))
    End Sub

    <Fact>
    Public Sub StreamSourceReadsWritesAndReportsFailures()
        Dim stream As New SlowStream(Text.Encoding.ASCII.GetBytes("hello"))
        Dim source As New StreamMessageSource(stream)
        Dim buffer() As Byte = Text.Encoding.ASCII.GetBytes("HELLO")
        Dim read(15) As Byte
        Dim bytesRead As Integer
        ' "HE" overwrites the first two bytes and leaves the position at 2. The completed write
        ' delivers Nothing as message 1.
        source.BeginWrite(buffer, 0, 2)
        Dim machine As PooledMachine = PooledMachine.OnSource(source, 3)
        machine.Waiting.OnMessage = Sub(s, m, src)
                                        machine.Messages.Add(m)
                                        Select Case machine.Messages.Count
                                            Case 1
                                                ' Reading from position 2 gets "llo", three bytes.
                                                ' The source refuses a second BeginRead while this
                                                ' slow read is outstanding.
                                                source.BeginRead(read, 0, 16)
                                                Refused("AsyncInProgress", Sub() source.BeginRead(read, 0, 16))
                                            Case 2
                                                bytesRead = source.BytesRead
                                                ' The position is now 5, at the end of a
                                                ' MemoryStream built on a fixed array, so the write
                                                ' cannot grow the stream. Its NotSupportedException
                                                ' arrives as message 3.
                                                source.BeginWrite(buffer, 0, 5)
                                            Case 3
                                                s.MoveTo("Done")
                                        End Select
                                    End Sub
        machine.Start()
        Assert.True(machine.Ended.WaitOne(10000))
        Assert.Null(machine.LastException)
        Assert.Null(machine.Messages(0))
        Assert.Null(machine.Messages(1))
        Assert.Equal(3, bytesRead)
        Assert.Equal("llo", Text.Encoding.ASCII.GetString(read, 0, 3))
        Assert.IsType(Of NotSupportedException)(machine.Messages(2))

        Dim synchronous As New StreamMessageSource(New SyncStream())
        ' With SyncStream the write has finished before BeginWrite returns, so MessageReady is
        ' already true.
        synchronous.BeginWrite(buffer, 0, 5)
        Assert.True(synchronous.MessageReady)
        Assert.Null(synchronous.RetrieveMessage())
        ' Starting at position 1 of "HELLO" leaves "ELLO", so BytesRead is 4.
        synchronous.InternalStream.Position = 1
        synchronous.BeginRead(read, 0, 16)
        Assert.Null(synchronous.RetrieveMessage())
        Assert.Equal(4, synchronous.BytesRead)
    End Sub

    <Fact>
    Public Sub AlwaysSignaledSourceIsAlwaysReady()
        Dim machine As PooledMachine = PooledMachine.Collect(New AlwaysSignaledMessageSource, 1)
        ' An always-signalled source delivers Nothing as its message.
        Assert.Equal(New Object() {Nothing}, machine.Messages.ToArray())
    End Sub

End Class
