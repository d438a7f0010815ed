Imports Xunit
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A state whose actions are given by the test.</summary>
Public Class TestState
    Inherits DynamicState

    ''' <summary>
    ''' Each handler is a public field that tests may replace after construction, as TraceTests does
    ''' with OnMessage; while a field is Nothing, the matching override does nothing.
    ''' </summary>
    Public OnEnter As Action(Of TestState)
    Public OnMessage As Action(Of TestState, Object, IMessageSource)
    ''' <summary>
    ''' No constructor parameter sets this handler, so tests assign it in an object initializer;
    ''' while it is Nothing, exceptions go to the base handling instead.
    ''' </summary>
    Public OnException As Action(Of TestState, Exception)

    Public Sub New(ByVal name As String, Optional ByVal enter As Action(Of TestState) = Nothing, Optional ByVal message As Action(Of TestState, Object, IMessageSource) = Nothing)
        MyBase.New(name)
        OnEnter = enter
        OnMessage = message
    End Sub

    Public ReadOnly Property Owner() As StateMachineBase
        Get
            Return Machine
        End Get
    End Property

    ''' <summary>
    ''' Test handlers call this because they get only the state; UnmanagedMachineTests shows that an
    ''' unknown name ends the machine with the InvalidState message, and Nothing ends it with an
    ''' ArgumentNullException.
    ''' </summary>
    Public Sub MoveTo(ByVal name As String)
        NextState(name)
    End Sub

    Public Overrides Sub EnterState()
        If OnEnter IsNot Nothing Then OnEnter(Me)
    End Sub

    Public Overrides Sub MessageReceived(ByVal message As Object, ByVal source As IMessageSource)
        If OnMessage IsNot Nothing Then OnMessage(Me, message, source)
    End Sub

    Public Overrides Sub ExceptionReceived(ByVal ex As Exception)
        ' The Else branch keeps the base behaviour, which in these tests still ends the machine in
        ' its end state after an exception.
        If OnException IsNot Nothing Then OnException(Me, ex) Else MyBase.ExceptionReceived(ex)
    End Sub
End Class

''' <summary>A pooled machine that records what it does.</summary>
Public Class PooledMachine
    Inherits StateMachine

    ''' <summary>
    ''' One entry is added per transition through StateTransitionMonitor, so the order of the list
    ''' is the order of the states entered.
    ''' </summary>
    Public ReadOnly Visited As New List(Of String)
    ''' <summary>
    ''' Nothing resets this event, so once ReachedEndState fires, every later WaitOne returns at
    ''' once.
    ''' </summary>
    Public ReadOnly Ended As New ManualResetEvent(False)
    Public ReadOnly Messages As New List(Of Object)
    ''' <summary>
    ''' Filled together with Messages, so index i of both lists describes the same message.
    ''' </summary>
    Public ReadOnly Threads As New List(Of Integer)
    ''' <summary>
    ''' Only OnSource sets this; it stays Nothing for a machine built directly with the constructor.
    ''' </summary>
    Public Waiting As TestState

    Public Sub New(ByVal ParamArray states() As DynamicState)
        Me.New(StateMachineFlags.None, states)
    End Sub

    Public Sub New(ByVal flags As StateMachineFlags, ByVal ParamArray states() As DynamicState)
        MyBase.New(flags, states)
        ' Field initializers have run by the time MyBase.New returns, so Visited and Ended exist
        ' here.
        StateTransitionMonitor = AddressOf Visited.Add
        AddHandler ReachedEndState, Sub(sender) Ended.Set()
    End Sub

    ''' <summary>A machine that waits on the source and records its messages until it has count
    ''' of them or the end marker Nothing, then goes to its end state "Done".</summary>
    Public Shared Function OnSource(ByVal source As IMessageSource, ByVal count As Integer, Optional ByVal flags As StateMachineFlags = StateMachineFlags.None) As PooledMachine
        ' The variable is declared before it is assigned so the lambdas can capture it; they run
        ' only after the machine is started, when it is already set.
        Dim machine As PooledMachine = Nothing
        machine = New PooledMachine(flags,
            New TestState("Waiting", Sub(s) machine.ActiveMessageSource = source,
                          Sub(s, m, src)
                              machine.Messages.Add(m)
                              machine.Threads.Add(Thread.CurrentThread.ManagedThreadId)
                              ' Nothing ends the run early whatever the count. With count 3, the
                              ' third message moves to Done. With count 0, Messages.Count is at
                              ' least 1 after the Add, so only Nothing can end the run.
                              If m Is Nothing OrElse machine.Messages.Count = count Then s.MoveTo("Done")
                          End Sub),
            New TestState("Done"))
        ' GetState returns the base state type; the cast lets tests reach Waiting's handler
        ' fields.
        machine.Waiting = CType(machine.GetState("Waiting"), TestState)
        Return machine
    End Function

    ''' <summary>Starts OnSource's machine and waits for its end.</summary>
    Public Shared Function Collect(ByVal source As IMessageSource, ByVal count As Integer) As PooledMachine
        Dim machine As PooledMachine = OnSource(source, count)
        machine.Start()
        ' The 10000 ms bound fails the test instead of hanging it when the end state is never
        ' reached.
        Assert.True(machine.Ended.WaitOne(10000), "the machine did not reach its end state")
        Return machine
    End Function

    ''' <summary>
    ''' Lets test code call SetTraceLevel through this class; TraceTests uses it to turn tracing on
    ''' and then Off again.
    ''' </summary>
    Public Shared Sub Level(ByVal options As SCTraceSwitch.TraceOptions)
        SetTraceLevel(options)
    End Sub
End Class

''' <summary>An unmanaged machine that records what it does.</summary>
Public Class DirectMachine
    Inherits UnmanagedStateMachine

    Public ReadOnly Visited As New List(Of String)

    Public Sub New(ByVal ParamArray states() As DynamicState)
        Me.New(StateMachineFlags.None, states)
    End Sub

    Public Sub New(ByVal flags As StateMachineFlags, ByVal ParamArray states() As DynamicState)
        MyBase.New(flags, states)
        StateTransitionMonitor = AddressOf Visited.Add
    End Sub
End Class

Public Module Refusals
    ''' <summary>Asserts that the action throws a StateException of exactly that type with the key's message.</summary>
    Public Sub Refused(ByVal key As String, ByVal action As Action)
        Assert.Equal(StateException.GetResourceString(key), Assert.Throws(Of StateException)(action).Message)
    End Sub

    ''' <summary>
    ''' This overload accepts lambdas that return a value. Both overloads compare against the
    ''' resource text rather than a literal, so rewording a resource does not break them.
    ''' </summary>
    Public Sub Refused(ByVal key As String, ByVal action As Func(Of Object))
        Assert.Equal(StateException.GetResourceString(key), Assert.Throws(Of StateException)(action).Message)
    End Sub
End Module
