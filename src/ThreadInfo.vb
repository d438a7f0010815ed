#Region " Option Statements "

Option Explicit On
Option Strict On

#End Region

#Region " Imports "

Imports System.Threading

#End Region

#Region " Internal classes "

''' <summary>
''' Contains thread info. When a thread is "Exclusive", the state machines will run in a thread
''' with no other state machines. If a thread is not "Exclusive" the thread might be used by
''' State machines not designated as "Exclusive". 
''' </summary>
Friend Class ThreadInfo

#Region " Fields "

    ' The thread object
    Private m_Thread As System.Threading.Thread

    ' Indicates wether this thread is exclusive
    Private m_Exclusive As Boolean

    ' Indicates to this thread the exit state. If noone is referring to this thread
    ' any longer the thread will do some self-cleanup
    Private m_ExitThread As Boolean

    ' The statemachines associated with this thread
    Private m_StateMachines As ArrayList

    ' The state machines for which the AbortException needs to be called.
    Private m_AbortPendingList As ArrayList

    ' We use this StringBuilder as a lock to synchronize
    ' calls between the different state machines.
    Private m_StateCallLock As New Text.StringBuilder("Synchronizes state calls")

    ' We use this AlarmMessageSource as a way to detect timeouts if nothing else is going on.
    ' This is specifically used when we have state machines in a thread and 
    ' a longer period of time no messages arrive. 
    Private m_AlarmMessageSource As AlarmMessageSource

    ' Setting this member to true will have the effect that as soon as all statemachines
    ' are removed from this thread, this thread will be terminated.
    Private m_KillThreadIfPossible As Boolean

    ' Indicates if the thread is in an interruptable wait state (if so the thread can be
    ' interrupted, if not you can assume a thread is not actively waiting.)
    Private m_InterruptableWait As Boolean

    ' Set when a machine is added or removed, so that a wait begun just before the change
    ' still wakes up.
    Private m_WakeUp As New AutoResetEvent(False)

#End Region

#Region " The thread process "

    ' The thread cycle
    Private Sub ThreadCycle()
        Dim SourceIdx As Integer
        Dim StatemachineIndex As Integer
        Dim Source As IMessageSource

        ' The Amalgamated list of WaitHandles
        Dim WaitHandles As ArrayList
        Dim FoundMessage As Boolean

        ' Declared here rather than in the loops so the StateAbortException handler can see
        ' the machine whose source failed.
        Dim SM As IStateMachine

        Dim i As Integer

        ' We have to stay in this cycle until the m_ExitThread member is set to true.
        ' For the rest we wait for messages in sources.
        While True

            '
            ' Send abort messages to the state machines.
            '
            SendAbortMessages()

            StatemachineIndex = 0

            If m_StateMachines.Count = 0 Then
                If m_KillThreadIfPossible Then
                    SyncLock StateManager.SyncRoot
                        ' Checked again after taking StateManager.SyncRoot. Only a list still
                        ' empty at that point ends the thread.
                        If m_StateMachines.Count = 0 Then
                            StateManager.RemoveThreadFromList(Me)
                            Return
                        End If
                    End SyncLock
                Else
                    Try
                        ' This flag gates Interrupt in KillTheThread. It limits interrupts to
                        ' this sleep and the WaitAny, never during delivery.
                        m_InterruptableWait = True

                        ' There are no state machines in this thread. We just wait to be killed
                        ' or be signalled to be recycled. A kill that came before this point
                        ' ends the thread here; a later one sets m_WakeUp.
                        If m_ExitThread Then Exit While
                        m_WakeUp.WaitOne()

                    Catch thr As ThreadInterruptedException

                        ' Leaves only when marked for exit and empty. Any other interrupt
                        ' means a machine was added or removed.
                        If m_StateMachines.Count = 0 And m_ExitThread Then
                            Exit While
                        Else
                            ' Was probably interrupted to work on a statemachine
                        End If

                    Finally

                        ' Cleared in Finally so no later Interrupt targets the thread while it
                        ' runs a machine.
                        m_InterruptableWait = False

                    End Try
                End If
            End If

            ' Set when any message is delivered, which skips the wait so polling restarts at
            ' once.
            FoundMessage = False

            ' Go thru all state machine to receive and deliver messages.
            Do While True

                ' Retrieve state machine for this thread. An abort from another thread may have
                ' removed it since the count was read.
                SyncLock m_StateMachines.SyncRoot
                    If StatemachineIndex >= m_StateMachines.Count Then Exit Do
                    SM = DirectCast(m_StateMachines.Item(StatemachineIndex), StateMachine)
                End SyncLock

                ' Machines are removed here even when ReleaseMachine is never called. Removing
                ' one shifts the list down, so the index steps back to revisit the same slot.
                If SM.InEndState OrElse SM.ActiveMessageSources Is Nothing Then

                    ' This state machine is in end state or has no message sources left,
                    ' we remove it.
                    ' This is needed when a state machine takes no more messages and stays
                    ' in the end state. Though you can remove a state machine via 
                    ' ReleaseMachine, RemoveStateMachine will get called via there, 
                    ' the ReleaseMachine method is not required to be called by the user
                    ' so we have to be aware of the possibility that he does not.
                    RemoveStateMachine(SM)

                    ' Return one index into the m_StateMachines Array as we have removed 
                    ' this state machine and we still have to work on the next
                    ' state machine in the list (at the new index, location
                    ' Index) 
                    StatemachineIndex -= 1

                Else

                    ' The bound is evaluated once. Only the delivery path shortens the array,
                    ' and it always ends in Exit For.
                    For SourceIdx = 0 To SM.ActiveMessageSources.Length - 1
                        Source = SM.ActiveMessageSources(SourceIdx)
                        Try
                            ' if message is ready, process it.
                            If Source.MessageReady Then
                                ' Removing the one-shot source before delivery means the
                                ' handler sees the list without it and may assign new sources.
                                If (Source.Flags And MessageSourceFlags.OneShot) <> 0 Then

                                    If (Source.Flags And MessageSourceFlags.AutoDispose) <> 0 Then

                                        ' This transitions is only allowed once
                                        Try

                                            ' Dispose of this source because it was
                                            ' called only once.
                                            DirectCast(Source, IDisposable).Dispose()

                                        Catch

                                        End Try
                                    End If

                                    If SM.ActiveMessageSources.Length = 1 Then

                                        SM.ActiveMessageSources = Nothing

                                    Else

                                        With SM

                                            ' Promote the next sources one place up the list
                                            If SourceIdx < UBound(.ActiveMessageSources) Then
                                                ' Example: sources A, B, C with A firing at index 0
                                                ' leaves B, C, and UBound drops from 2 to 1.
                                                For i = SourceIdx + 1 To UBound(.ActiveMessageSources)
                                                    .ActiveMessageSources(i - 1) = .ActiveMessageSources(i)
                                                Next
                                            End If
                                            ReDim Preserve .ActiveMessageSources(UBound(.ActiveMessageSources) - 1)

                                            ' Keeps the index on the promoted source. The Exit
                                            ' For below leaves the loop after delivery anyway,
                                            ' so the For bound, fixed at loop start, is never
                                            ' reached stale.
                                            SourceIdx -= 1

                                        End With ' SM

                                    End If
                                End If

                                ' Deliver Message to state machine
                                ' and exit the for-loop and restart our circle.
                                SyncLock Me.m_StateCallLock
                                    ' Retrieve message and send it to the selected state
                                    Try
                                        ' Every call into a machine on this thread, including
                                        ' aborts, happens under m_StateCallLock, so handlers
                                        ' never run concurrently. Exceptions from
                                        ' RetrieveMessage or SendMessage go to SendException,
                                        ' and failures there are dropped.
                                        SM.SendMessage(Source.RetrieveMessage(), Source)
                                    Catch ex As Exception
                                        Try
                                            ' Send message.
                                            SM.SendException(ex)
                                        Catch innerEx As Exception
                                            ' Catch all possible exception... already done.
                                        End Try
                                    End Try

                                    ' A handler that leaves no sources and no end state gets
                                    ' an InvalidMessageSource StateException. Otherwise the
                                    ' machine is removed on the next pass.
                                    If SM.ActiveMessageSources Is Nothing Then
                                        Try
                                            If Not SM.InEndState Then
                                                ' Message sent.
                                                ' We are expecting a call to ReleaseStateMachine, otherwise this
                                                ' would create an infinite loop since ActiveMessageSources is still nothing
                                                SM.SendException(New StateException("InvalidMessageSource"))
                                            End If
                                        Catch
                                            ' Ignore.
                                        End Try
                                    End If

                                End SyncLock
                                FoundMessage = True

                                ' If we are found a message break out and start the sends from top again
                                Exit For

                            ElseIf Source.WaitExpiration > DateTime.MinValue AndAlso _
                               Source.WaitExpiration < Now Then

                                ' No lock is taken for timeouts. Sending repeats every pass
                                ' until the source changes WaitExpiration or delivers.
                                Try
                                    ' Send message.
                                    SM.SendException(New StateTimeoutException(Source))
                                Catch
                                    ' Catch all possible exception... already done.
                                End Try

                            End If
                        Catch
                            ' Silently discard the error
                        End Try

                    Next

                End If

                ' Prepare for smooth running
                StatemachineIndex = StatemachineIndex + 1
                If StatemachineIndex >= m_StateMachines.Count Then Exit Do
            Loop

            '
            ' Send abort messages to state machines 
            ' inside this thread.
            '
            SendAbortMessages()

            ' Make sure that we can still find machines...
            If Not FoundMessage AndAlso m_StateMachines.Count > 0 Then

                ' No message dispatched... do a sleep till time of earliest message
                ' We will use our Alarm message source to wake up at the earliest
                ' expiration time.
                WaitHandles = New ArrayList

                ' MaxValue means no source has an expiration, so no alarm is armed.
                Dim lowestTime As DateTime = DateTime.MaxValue

                ' Quick loop to determine sleeping situation
                SyncLock m_StateMachines.SyncRoot
                    Try

                        For Each SM In m_StateMachines
                            If SM.ActiveMessageSources IsNot Nothing Then
                                For Each Source In SM.ActiveMessageSources
                                    If Source IsNot Nothing Then
                                        Dim WH As WaitHandle
                                        Try
                                            WH = Source.MessageReadySignal
                                            If WH Is Nothing Then
                                                Throw New StateAbortException
                                            End If
                                        Catch
                                            ' Any handle failure becomes StateAbortException.
                                            ' This ends the whole scan, so no wait happens on
                                            ' this pass.
                                            Throw New StateAbortException
                                        End Try

                                        ' Duplicates are skipped because WaitHandle.WaitAny
                                        ' rejects the same handle twice.
                                        If Not WaitHandles.Contains(WH) Then
                                            WaitHandles.Add(WH)
                                        End If

                                        If Source.WaitExpiration > DateTime.MinValue AndAlso Source.WaitExpiration < lowestTime Then
                                            lowestTime = Source.WaitExpiration
                                        End If
                                    End If
                                Next
                            End If
                        Next

                        If lowestTime < DateTime.MaxValue Then
                            If m_AlarmMessageSource Is Nothing Then
                                ' The alarm is created once and re-armed later. Its due time
                                ' is the gap to the earliest expiration, e.g. an expiry 2
                                ' seconds ahead gives 2 seconds.
                                m_AlarmMessageSource = New AlarmMessageSource(lowestTime.Subtract(Now), TimeSpan.Zero)
                            Else
                                ' Change is threadsafe
                                m_AlarmMessageSource.Change(lowestTime.Subtract(Now), TimeSpan.Zero)
                            End If
                            ' The alarm handle wakes the wait when nothing else signals, so
                            ' timeouts get reported.
                            WaitHandles.Add(m_AlarmMessageSource.MessageReadySignal)
                        End If

                    Catch saEx As StateAbortException

                        ' The For Each stops at the machine whose source failed, so SM is that
                        ' machine.
                        If SM IsNot Nothing Then
                            ' If so we remove 
                            RemoveStateMachine(SM)
                        End If

                    Catch ex As Exception

                        ' Kind of hopeless here, I think to remove all messages,
                        ' or to throw an exception to all state machines does sound good.
                    End Try
                End SyncLock
                WaitHandles.Add(m_WakeUp)

                Try
                    Dim EnumWaitHandles As WaitHandle()
                    ReDim EnumWaitHandles(WaitHandles.Count - 1)

                    For i = 0 To WaitHandles.Count - 1
                        EnumWaitHandles(i) = DirectCast(WaitHandles.Item(i), WaitHandle)
                    Next

                    ' Wait for any of the signals in the Enum array.
                    m_InterruptableWait = True

                    ' No timeout is passed, because the alarm handle covers expirations.
                    ' The returned index is ignored since every machine is polled again.
                    ' WaitAny takes at most 64 handles; with more, the wake-up event is
                    ' waited on for a moment and every machine is polled again.
                    If EnumWaitHandles.Length > 64 Then
                        m_WakeUp.WaitOne(10)
                    Else
                        WaitHandle.WaitAny(EnumWaitHandles)
                    End If
                    ' Wheee... We finally received a live one... let's go...

                Catch thr As ThreadInterruptedException
                    ' Better run to work on a statemachine.
                Finally
                    m_InterruptableWait = False
                End Try
            End If
        End While

        ' End of the journey, remove this thread from the pool of threads...
        StateManager.RemoveThreadFromList(Me)

    End Sub

    Private Sub SendAbortMessages()
        While m_AbortPendingList.Count > 0
            ' Aborts are taken from the front and sent under m_StateCallLock on this thread.
            ' The entry is removed only after its call returns.
            With DirectCast(m_AbortPendingList(0), IStateMachine)
                SyncLock m_StateCallLock
                    Try
                        .SendException(New StateAbortException)
                    Catch
                        ' Catch all possible exceptions... they won't bother us
                        ' anyway.
                    End Try
                End SyncLock
            End With
            m_AbortPendingList.RemoveAt(0)
        End While
    End Sub

#End Region

    ''' <summary>
    ''' Gets a value indicating wether or not this thread is exclusive.
    ''' </summary>
    ''' <value></value>
    Friend ReadOnly Property Exclusive() As Boolean
        Get
            Return m_Exclusive
        End Get
    End Property

    Friend Sub New(ByVal Exclusive As Boolean, ByVal KillThreadIfPossible As Boolean)
        m_Exclusive = Exclusive
        m_KillThreadIfPossible = KillThreadIfPossible
        m_StateMachines = ArrayList.Synchronized(New ArrayList)
        m_AbortPendingList = ArrayList.Synchronized(New ArrayList)

        m_Thread = New Thread(AddressOf ThreadCycle)

        m_Thread.ApartmentState = ApartmentState.STA
        ' A background thread does not keep the process alive. The thread is not started here.
        m_Thread.IsBackground = True
        m_Thread.Name = "StateCoder thread"

    End Sub

    Friend Sub AddStateMachine(ByVal machine As StateMachine)
        SyncLock m_StateMachines.SyncRoot
            m_StateMachines.Add(machine)

            ' If state machine is wainting, wake it up to do the job
            m_WakeUp.Set()

            ' The thread is started by the first machine added. The spin holds the lock until
            ' the state leaves Unstarted, so a second add cannot call Start again.
            If (m_Thread.ThreadState And ThreadState.Unstarted) <> 0 Then
                m_Thread.Start()
                While (m_Thread.ThreadState And ThreadState.Unstarted) <> 0
                    Thread.SpinWait(1)
                End While
            End If
        End SyncLock
    End Sub

    Friend Sub RemoveStateMachine(ByVal machine As IStateMachine)
        ' An exclusive thread serves a single machine, so removing it marks the thread for
        ' exit. ThreadUsage then returns Integer.MaxValue.
        If Me.m_Exclusive Then

            ' if we would require an exclusive 'next' thread, remove this one
            ' which would be us since this is an exclusive thread, from the 
            ' StateManager
            Me.m_ExitThread = True
        End If
        ' A machine removed before its end state is queued and gets a StateAbortException on
        ' this thread from SendAbortMessages.
        If Not machine.InEndState Then
            ' If thread is aborted by force, tell state machine to abort
            ' in its thread.
            m_AbortPendingList.Add(machine)
        End If
        m_StateMachines.Remove(machine)

        ' If state machine is wainting, wake it up to do the job
        m_WakeUp.Set()
    End Sub

    ''' <summary>
    ''' Gets thread usage.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>If thread usage is at maximum, then this property returns 
    ''' Integer.MaxValue()</remarks>
    ''' <returns>An integer indicating the usage of this thread. The higher the
    ''' value, the heavier utilization of the thread.</returns>
    Friend ReadOnly Property ThreadUsage() As Integer
        Get
            If Me.m_ExitThread Then
                ' Thread is leaving or being killed.
                Return Integer.MaxValue
            Else
                Return m_StateMachines.Count
            End If
        End Get
    End Property

    Friend Sub KillTheThread(ByVal OnlyMark As Boolean)

        ' If we are going to kill the thread, then set the exit flag
        ' to indicate the state manager no longer is to use it.
        If OnlyMark Then
            ' Only mark...
            m_ExitThread = True
            Exit Sub
        End If

        ' We need to kill the state machines in this thread
        SyncLock Me.m_StateMachines.SyncRoot
            ' Each call removes index 0, so the loop ends when the list is empty. Machines not
            ' in end state are queued for abort.
            While m_StateMachines.Count > 0
                RemoveStateMachine(DirectCast(m_StateMachines(0), IStateMachine))
            End While
        End SyncLock

        m_ExitThread = True
        ' If state machine is wainting, wake it up to do the job; a thread not yet waiting
        ' finds the wake-up event set
        If (m_Thread.ThreadState And ThreadState.WaitSleepJoin) <> 0 AndAlso m_InterruptableWait Then
            m_Thread.Interrupt()
        Else
            m_WakeUp.Set()
        End If

        ' Cleanup alarms.
        If m_AlarmMessageSource IsNot Nothing Then
            m_AlarmMessageSource.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Returns False when absent, the Function's default value.
    ''' </summary>
    Friend Function ContainsMachine(ByVal sm As StateMachineBase) As Boolean
        If m_StateMachines.Contains(sm) Then Return True
    End Function

    Friend Function GetSnapShot() As String
        ' Returns Nothing when tracing is off.
        If StateManager.m_TraceSwitch.Level = TraceLevel.Off Then Exit Function

        With New Text.StringBuilder
            .Append(String.Format("Thread state: {0}, Machines: {1}", Me.m_Thread.ThreadState, Me.m_StateMachines.Count))
            .Append(vbNewLine)

            .Append("State Machines, messages: ")
            .Append(vbNewLine)

            Dim Source As IMessageSource

            ' State machines and their message sources
            SyncLock m_StateMachines.SyncRoot
                For Each SM As StateMachine In m_StateMachines
                    .Append(SM.ToString)
                    .Append(",")
                    If SM.ActiveMessageSources IsNot Nothing Then
                        For Each Source In SM.ActiveMessageSources
                            ' "+" marks a source with a message ready, "-" one without.
                            If Source.MessageReady Then
                                .Append("+")
                            Else
                                .Append("-")
                            End If
                            .Append(Source.ToString)
                        Next
                    End If
                    .Append(vbNewLine)
                Next
            End SyncLock

            Return .ToString
        End With

    End Function

End Class

#End Region
