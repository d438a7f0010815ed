Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' A pooled machine. It is registered with StateManager after entering its first non-end state
''' outside a nested entry, and its ActiveMessageSources are what the pool thread monitors.
''' </summary>
Public MustInherit Class StateMachine
  Inherits StateMachineBase
  Implements IStateMachine

  '  *** constructors ***
  Public Sub New()
    MyBase.Initialize(StateMachineFlags.None, Nothing)
  End Sub
  Public Sub New(ByVal flags As StateMachineFlags)
    MyBase.Initialize(flags, Nothing)
  End Sub
  Public Sub New(ByVal flags As StateMachineFlags, ByVal States() As DynamicState)
    If States Is Nothing OrElse UBound(States) < 0 Then
      Throw New StateException("IllegalParameterValue")
    End If
    MyBase.Initialize(flags, States)
  End Sub


  ' *** methods common to all state machine implementations ***
  Public Overridable Sub Start()

    ' (for now) only start once
    If Me.m_NotYetRegistered = False Then
      ' Only one Start per run. Reset re-arms m_NotYetRegistered so Start can run again.
      Throw New StateException("MachineAlreadyStarted")
    End If

    ' start the state machine by 
    Me.SetNextState(Me.m_InitialStateKey)

    ' detect illegal forwarding to the end state condition
    If Me.m_NotYetRegistered AndAlso (Me.m_InEndState = False) Then
      ' This check runs after the initial state's EnterState, so sources assigned during entry
      ' count: only a machine with sources was registered. A machine that went straight to the
      ' EndState needs none. Once registered, the pool thread may already have taken the sources.
      Throw New StateException("MissingMessageSource")
    End If

  End Sub

  ' notice that this is sealed - so all implementation must start or come from abort state to execute further
  Protected NotOverridable Overloads Overrides Sub CallCurrentEnterState()

    ' save expected current value
    Dim originalvalue As Boolean = Me.m_InEnterState
    ' The flag is saved and restored so a transition made from inside EnterState sees itself as
    ' nested. Registration then happens only at the outermost entry.
    Me.m_InEnterState = True

    ' signal that the target state has been achieved
    If m_TraceSwitch.OnEnterState Then
      Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.EnterState, Me, Nothing, Nothing, Nothing), "StateCoder")
    End If

    ' call the start method
    Try
      Me.m_CurrentState.EnterState()
    Catch ex As Exception

      ' * no rethrow possible, ignore errors here *
      Try
        ' Failures raised while handling the entry exception are discarded so the entry sequence
        ' always completes.
        Me.SendException(ex)
      Catch exloc As Exception

      End Try

    End Try

    ' signal that all entry functions have occurred
    Me.m_InEnterState = originalvalue

    ' check for more state related actions
    If Me.m_CurrentState.ToString = Me.m_EndStateKey Then

      ' * setup end state processing *
      If Not (Me.m_InEndState) Then
        ' The end state is recorded first. Clearing the sources afterwards is still accepted
        ' because the end-state check refuses only a list, and it disposes AutoDispose
        ' sources.
        Me.SetEndState(False)
        Me.ActiveMessageSources = Nothing
      End If

    Else

      ' registered with state manager
      If Me.m_NotYetRegistered AndAlso Not (Me.m_InEnterState Or Me.m_InEndState) AndAlso Me.m_ActiveMessageSources IsNot Nothing Then
        ' Registration is skipped during nested entry, in the EndState and without message
        ' sources (Start then refuses the machine), and happens only once per run.
        StateManager.RegisterNewStateMachine(Me, Me.m_InitializationFlags)
        Me.m_NotYetRegistered = False
      End If

    End If

  End Sub

  '  *** methods for handling machine state and message passing ***
  Protected Overloads Overrides Sub SendMessage(ByVal msg As Object, ByVal source As IMessageSource) Implements IStateMachine.SendMessage
    MyBase.SendMessage(msg, source)
  End Sub
  Protected Overloads Overrides Sub SendException(ByVal ex As Exception) Implements IStateMachine.SendException
    MyBase.SendException(ex)
  End Sub

  ''' <summary>
  ''' The state machine will set the Aborting property to true so that state machine objects
  ''' can find out if a state machine is in the process of being destroyed. Once in the end
  ''' state, the Aborting property will be set to false.
  ''' </summary>
  ''' <remarks></remarks>
  Public Overrides Sub AbortStateMachine()
    ' Unlike the base version, no exception is sent to the current state; the machine is only
    ' removed from its ThreadInfo.
    StateManager.AbortStateMachine(Me)
    Me.m_Aborting = True
  End Sub


  ' *** shadow all read-only and write-only property to avoid confusion in descendents ***

  ' when this state machine reaches a end state that is safe for abort, then this event will happen
  Public Overloads NotOverridable Overrides ReadOnly Property MessageReady() As Boolean Implements IStateMachine.InEndState
    Get
      Return MyBase.m_InEndState
    End Get
  End Property

  ' to be inherit by inheriting classes
  Private m_NotYetRegistered As Boolean = True
  Private m_InEnterState As Boolean

  ' The list of message sources is the mechanism that the state machine driver monitors to get a message
  ' if a state machine does not use some form of message source to implement this property, likely the
  ' state machine should be a arbitrary driven state machine.

  ' This call returns a list of message sources to the state machine as desired as listed above. In general
  ' you should only assign an array of message source objects instead of only one object for the most
  ' optimal code.

  ' The array notation of monitored objects is to allow for maximum flexibility while keeping this method
  ' property access, that is more like a function than a data member. Using an array is the fastest and
  ' most bread and butter method of handling large lists of objects. So while the calling convention may
  ' be a little strange - so you can change array sizes dynamically - the resulting code is frugile and
  ' good for reliablity / speed of operations.

  ' Arrays storing information are hard to use for declination, for that reason, does publish appropriate
  ' list of calls, but also says that is simpler - so here I am.

  Private m_ActiveMessageSources() As IMessageSource

  ' interface access to the list of monitored items
  Private Property IStateMachine_ActiveMessageSources() As IMessageSource() Implements IStateMachine.ActiveMessageSources
    Get
      Return m_ActiveMessageSources
    End Get
    Set(ByVal Value As IMessageSource())
      m_ActiveMessageSources = Value
    End Set
  End Property

  ' the actual property for the list of monitored items
  Public Property ActiveMessageSources() As IMessageSource()
    Get
      Return m_ActiveMessageSources
    End Get
    Set(ByVal Value As IMessageSource())
      Dim source As IMessageSource

      ' no message sources are allowed once the end state has been reached
      If m_InEndState AndAlso Value IsNot Nothing Then
        Throw New StateException("InvalidMessageSource")
      End If

      ' release the sources that are marked for automatic disposal
      If m_ActiveMessageSources IsNot Nothing Then
        For Each source In m_ActiveMessageSources
          ' AutoDispose sources in the old list are disposed unless the new list keeps them.
          If (source.Flags And MessageSourceFlags.AutoDispose) <> 0 AndAlso (Value Is Nothing OrElse Array.IndexOf(Value, source) < 0) Then
            Try
              CType(source, IDisposable).Dispose()
            Catch
            End Try
          End If
        Next
      End If

      m_ActiveMessageSources = Value
    End Set
  End Property

  ' variant of this property to get around the array limitation
  Public WriteOnly Property ActiveMessageSource() As IMessageSource
    Set(ByVal Value As IMessageSource)
      ' A single source is wrapped in a one-element array and goes through the same disposal and
      ' end-state rules.
      Me.ActiveMessageSources = New IMessageSource() {Value}
    End Set
  End Property


  ''' <summary>
  ''' This method handles events for specific types of environments. Depedendent on
  ''' environment varieable, post message to most useful place.
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <remarks>
  ''' NOTE: when non-deterministic machines come about, then need to override and handle
  ''' endstate process periodically.
  ''' </remarks>
  Protected Overrides Sub RaiseEndStateEvent(ByVal sender As StateMachineBase)

    ' *** this the control (windows forms version) ***

    ' this version of code sends the endstate method of the state machine to the Control message
    ' queue as that is thread reentrant and safe, even of the actual object is not.

    ' post the eventhandler to the message queue, otherwise synch problems are generated by the
    ' non-reentrant nature of win controls. Unforuntately the only way to get the list of callbacks
    ' is to get them by reflection. And since this is important, we will assume that the normal EndStateEvent
    ' will not generate a new name in a subsequent incarnation.

    Try
      ' Any failure, including one thrown by a handler, stops delivery to the remaining handlers
      ' and is discarded by the Catch below.
      Dim machinetype As Type = GetType(StateMachineBase)

      ' Visual Basic stores an event's handlers in a hidden field named after the event plus
      ' "Event". Renaming ReachedEndState breaks this lookup without any error.
      Dim myevent As Object = machinetype.InvokeMember("ReachedEndStateEvent", _
                Reflection.BindingFlags.Instance Or _
                Reflection.BindingFlags.NonPublic Or _
                Reflection.BindingFlags.GetField, Nothing, Me, Nothing)

      ' no events if nothing to call
      If myevent Is Nothing Then
        ' The field is Nothing when no handler is attached.
        Return
      End If

      Dim multidel As MulticastDelegate = CType(myevent, MulticastDelegate)
      Dim delval As System.Delegate

      ' for each event stub, see if its an endstateevent
      For Each delval In multidel.GetInvocationList()

        ' for win form message que processing
        If Not (delval.Target Is Nothing) Then
          ' Handlers whose target is a Control are run on that control's thread through
          ' Control.Invoke. That call blocks until the handler returns.
          If delval.Target.GetType().IsSubclassOf(GetType(Control)) Then

            ' post the reflected call to the work queue
            Dim targetControl As Control = CType(delval.Target, Control)
            targetControl.Invoke(delval, New Object() {sender})
            Continue For
          End If
        End If

        ' *** standard processing *** 
        Dim handler As StateMachineBase.ReachedEndStateEventHandler = CType(delval, StateMachineBase.ReachedEndStateEventHandler)
        ' All other handlers run on the thread that reached the EndState.
        handler(sender)

      Next

    Catch ex As Exception
      ' do nothing
    End Try

  End Sub

  ''' <summary>
  ''' Reset busy-spins, without sleeping or a timeout, until StateManager no longer lists this
  ''' machine. It then re-arms registration so Start can run again.
  ''' </summary>
  Public Overrides Sub Reset()

    'check for correct initial state
    If Me.m_InEndState = False Then
      Throw New StateException("EndStateReset")
    End If

    ' reset the state machine
    Do
      ' allow sufficient wait to get registered before reset
    Loop Until StateManager.IsMachineRegistered(Me) = False

    ' indicate that this machine is now started
    Me.m_NotYetRegistered = True

    ' reset this machine to the original condition
    MyBase.Reset()

  End Sub

End Class
