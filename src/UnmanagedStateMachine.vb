''' <summary>
''' This class is the basis for an unmanaged state machine processor. This class is
''' used be unmanaged state machines to process states without the benefit of multithreading
''' and other resource management capabilities of a few thread state machine processor. This
''' class uses the FirstMessageCalled flag to call the initial state if this state machine
''' is not able to process any events as of yet. The AbortStateMachine method only works in
''' unmanaged state machine to the extend that the machine must handle an exception in order
''' to return to the EnterState.
''' </summary>
''' <remarks>
''' The state objects used by this state machine will be notified of the AbortException thrown
''' by the MessageException method as specified below. To handle this, the state machine should
''' implement in the ExceptionReceived property a call to the person that aborted the machine
''' originally.
''' </remarks>
Public MustInherit Class UnmanagedStateMachine
  Inherits StateMachineBase

  ' *** constructors *** 
  Public Sub New()
    ' Initialize runs here in the derived constructor. With no array, states are read from
    ' ContainsStateAttribute entries on the concrete type.
    MyBase.Initialize(StateMachineFlags.None, Nothing)
  End Sub
  Public Sub New(ByVal flags As StateMachineFlags)
    MyBase.Initialize(flags, Nothing)
  End Sub
  Public Sub New(ByVal flags As StateMachineFlags, ByVal States() As DynamicState)
    ' This rejects a missing or empty array. A one-element array passes here but fails in
    ' Initialize because its initial and end keys match.
    If States Is Nothing OrElse UBound(States) < 0 Then
      Throw New StateException("IllegalParameterValue")
    End If
    MyBase.Initialize(flags, States)
  End Sub

  ''' <summary>
  ''' This method processes a generic message of any type with a specific destinying source for
  ''' the event.
  ''' </summary>
  ''' <param name="msg"></param>
  ''' <param name="source"></param>
  ''' <remarks>
  ''' This method will automatically the start state if is the first message processed by this
  ''' state machine.
  ''' </remarks>
  Public Shadows Sub SendMessage(ByVal msg As Object, ByVal source As IMessageSource)

    ' if current state is not set yet, the next state is set to the start state
    ' note that a startstate and endstate may be the same state with a transition
    ' crossing back over the same state to get to the end
    If Me.FirstMessageCalled = False AndAlso Me.m_CurrentState Is Nothing Then
      ' The first message starts the machine. The initial state's EnterState runs before the
      ' message is delivered, and the message goes to whatever state is current after that
      ' entry.
      Me.SetNextState(Me.m_InitialStateKey)
      ' The flag is set only after a successful transition, so if SetNextState throws, the next
      ' message tries to start again.
      Me.FirstMessageCalled = True
    End If

    MyBase.SendMessage(msg, source)

  End Sub

  ''' <summary>
  ''' This method passes on an exception received to the state machine to process via the various
  ''' methods exposed by the state object.
  ''' </summary>
  ''' <param name="ex"></param>
  ''' <remarks>
  ''' Due to complications of differents types of state machines, the exposure of exception processing
  ''' is handled in the unmanaged state machine on notification to other state machine officials. In
  ''' general, state objects implementing exceptions should be language agnostic and code for the state
  ''' machine type in an effort to produce pluggable code. As such, it is recommend that first in cases
  ''' where the underlying state machine is always unmanaged and the event of MessageException replaces
  ''' the method raising the MessageException() method. 
  ''' </remarks>
  Public Shadows Sub SendException(ByVal ex As Exception)
    MyBase.SendException(ex)
  End Sub

  ' when this state machine reaches a end state that is safe for abort, then this event will happen
  Public NotOverridable Overrides ReadOnly Property MessageReady() As Boolean
    Get
      ' Sealed so derived machines cannot report readiness other than reaching the EndState.
      Return MyBase.m_InEndState
    End Get
  End Property

  ' after a reset the next message enters the initial state again
  Public Overrides Sub Reset()
    MyBase.Reset()
    Me.FirstMessageCalled = False
  End Sub

  ' indicates that the first message this state machine should process is sent to the start state
  Private FirstMessageCalled As Boolean

End Class
