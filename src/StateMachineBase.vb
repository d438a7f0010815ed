Imports System.Threading
Imports System.Text
Imports System.Security
Imports System.ComponentModel

''' <summary>
''' This class contains the basic capabilities of a StateCoder driven state machine. It is not
''' intended to be inheritable, but instead provides the lowest level base behavior that all
''' state machines require.
''' </summary>
''' <remarks>
''' StateTransition and State objects require knowledge of the operation of the state machine
''' object, but some machines need to operation without a complete implentation, just by adding
''' states in many different locations. This is the standard base class for that situation.
''' StateMachineBase creates these objects from a DynamicSTate array passed on the constructor
''' and initializes all internal variables as appropriate.
''' </remarks>
<LicenseProvider(GetType(Xheo.Licensing.ExtendedLicenseProvider))> _
Public MustInherit Class StateMachineBase
  Implements IMessageSource

  ' *** building block methods - to be used by all derived state machines

  ' *** methods and properties dealing with the completion of the state machine

  ''' <summary>
  ''' This property represents the text version of the StateName that
  ''' returns the state machine to the EndState for processing.
  ''' </summary>
  ''' <value></value>
  ''' <remarks></remarks>
  Public ReadOnly Property EndStateName() As String
    Get
      ' For a machine built from a state array this key is the ToString of the last entry. For
      ' an attribute-built machine it is the type name of the state loaded with flag value 2.
      Return Me.m_EndStateKey
    End Get
  End Property

  ''' <summary>
  ''' This read only event arrives when the state machine has been driven into
  ''' the EndState. One event will arrive when this transition happens.
  ''' </summary>
  ''' <remarks>
  ''' Specialized state transition function names can be implemented by the developer
  ''' to provide explicit events for monitoring state change.
  ''' 
  ''' Once the state machine is in the EndState and the EndState Event has been
  ''' sent, externally initiated events can be sent to the state machine. These
  ''' events can start transitions managed by the state machine or produce an
  ''' exception which can be passed to the current state. If the exception is
  ''' an AbortException, the state machine will automatically force a transition
  ''' back to the EndState.
  ''' </remarks>
  Public Event ReachedEndState(ByVal sender As Object)

  ''' <summary>
  ''' This function finishes setting up the state machine and is typically
  ''' called after the deriving class has been fully initialized.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Sub Initialize(ByVal flags As StateMachineFlags, ByVal States() As State)

    ' save flags for future reference
    Me.m_InitializationFlags = flags

    ' store state information
    If Not (States Is Nothing) Then
      ' The first array entry becomes the InitialState and the last becomes the EndState, each
      ' keyed by its ToString.
      Me.InitializeStateTable(States) ' dynamic state machine
    Else
      ' With no array, the state table and both keys come from ContainsStateAttribute entries on
      ' the concrete derived type.
      Me.InitializeStateTable() ' static state machine
    End If

    ' restate object requirements
    If Me.m_InitialStateKey Is Nothing Then
      ' These checks run after either table builder, so both paths are held to the same rules. A
      ' machine without an initial key could never be started by SetNextState.
      Throw New StateException("BadInitialState")
    End If
    If Me.m_EndStateKey Is Nothing Then
      Throw New StateException("BadEndState")
    End If
    ' A one-element state array also fails here, because index 0 and UBound name the same state.
    If (Me.m_InitialStateKey = Me.m_EndStateKey) Then
      Throw New StateException("InitialAndEndMatch")
    End If

    ' done with initialization process

  End Sub

  ''' <summary>
  ''' This property allows the caller to setup the StateTransition entry point
  ''' for automatic state monitoring.
  ''' </summary>
  ''' <value></value>
  ''' <remarks>
  ''' This callback will only return the name of the new state. This function
  ''' should not perform any work, but in general is used to display the state
  ''' machine visual or visualize the state transition. 
  ''' </remarks>
  Public WriteOnly Property StateTransitionMonitor() As StateTransition
    Set(ByVal Value As StateTransition)
      ' The callback runs inside SetNextState after the current state has been replaced and
      ' before its EnterState. It receives the name exactly as passed to SetNextState.
      Me.m_StateTransitionCall = Value
    End Set
  End Property

  ''' <summary>
  ''' This function will reset the state machine to its blank state and allow
  ''' it to run
  ''' successfully back to the EndState. This allows a state machine to be
  ''' reused without having to create and initialize another instance. Some
  ''' implementations do not support this function.
  ''' </summary>
  ''' <remarks></remarks>
  Public Overridable Sub Reset()
    ' Reset is only legal once the EndState has been reached. A running machine throws instead.
    If Me.m_InEndState = False Then
      Throw New StateException("EndStateReset")
    End If

    ' allow machine to run once more
    Me.m_InEndState = False
    ' the end-state signal is cleared together with the flag that it reports
    SyncLock StateMachineBase.synchandle
      If Me.m_EndStateEvent IsNot Nothing Then Me.m_EndStateEvent.Reset()
    End SyncLock

    ' notify that reset has occurred
    If m_TraceSwitch.OnReset Then
      Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.Reset, Me, Nothing, Nothing, Nothing), "StateCoder")
    End If

    ' return state machine to virgin state
    Me.m_CurrentState = Nothing
    ' Clearing the current state lets the next SetNextState skip the end-state guard, so the
    ' machine can leave the EndState again.
    Me.m_Aborting = False

  End Sub

  ''' <summary>
  ''' This function marks the state machine as being finished. It sets the current
  ''' state to the final state, raises the appropriate events to inform any
  ''' listeners that the machine is finished and sets any sychronous objects (like
  ''' WaitHandles) so that they reflect that state.
  ''' </summary>
  ''' <remarks></remarks>
  Friend Sub SetEndState(ByVal Force As Boolean)

    ' set the current state to end
    Me.m_CurrentState = Me.GetState(Me.m_EndStateKey)
    ' The flag is set before any event or signal. Handlers therefore already see MessageReady as
    ' True, and a Reset called from a handler passes its check.
    Me.m_InEndState = True

    ' !! signals and events are complicated !!
    Dim EventRaised As Boolean
    ' By default the event is raised first and the wait handle is set afterwards.
    ' RaiseEndStateEventAfterSignal reverses that order so waiters are released before handlers
    ' run. EventRaised records whether the event has already been raised, so it is raised
    ' exactly once either way.
    If (Me.m_InitializationFlags And StateMachineFlags.RaiseEndStateEventAfterSignal) = 0 Then
      RaiseEndStateEvent(Me)
      EventRaised = True
    End If

    ' optionally called when start of state machine needs to signal a state machine operation
    If Me.m_EndStateEvent IsNot Nothing Then
      ' The handle exists only if MessageReadySignal was read earlier. A handle created later
      ' starts signaled because it is constructed from m_InEndState. Both places take the same
      ' shared lock.
      SyncLock StateMachineBase.synchandle
        Me.m_EndStateEvent.Set()
      End SyncLock
    End If

    ' event if sych object have shown up
    If EventRaised = False Then
      RaiseEndStateEvent(Me)
    End If

    ' notify that the end state has been detected
    If m_TraceSwitch.OnFinalState Then
      Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.FinalState, Me, Nothing, Nothing, Nothing), "StateCoder")
    End If

  End Sub

  ''' <summary>
  ''' Once the new state has been setup within a state transition or a state machine
  ''' method, the new state is typically called to enter it. This function will signal
  ''' that the new state has been entered and should execute all necessary code to
  ''' accomplish any initialization used by the state machine. To handle exceptions,
  ''' developers can implement their own functions, but be sure to call this one
  ''' to assure the state transition is approrilately setup.
  ''' </summary>
  ''' <remarks></remarks>
  Protected Overridable Sub CallCurrentEnterState()

    ' signal that the target state has been achieved
    If m_TraceSwitch.OnEnterState Then
      Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.EnterState, Me, Nothing, Nothing, Nothing), "StateCoder")
    End If

    ' call the start method
    Try
      ' An exception from EnterState is passed to the current state as an exception message.
      ' That may itself force a transition to the EndState, so the end check below reads
      ' m_CurrentState after it.
      Me.m_CurrentState.EnterState()
    Catch ex As Exception
      ' * no rethrow possible, ignore errors here *
      SendException(ex)
    End Try

    ' check for end state
    If Me.m_CurrentState.ToString = Me.m_EndStateKey Then
      ' * assure EndState processing *
      If Me.m_InEndState = False Then
        ' The m_InEndState guard keeps SetEndState to one call per run, even when the end state
        ' is entered again.
        SetEndState(False)
      End If
    End If

  End Sub

  ''' <summary>
  ''' This function will set the next state as the current state and execute the EnterState
  ''' methods in the object from where the code is executing.
  ''' </summary>
  ''' <param name="NextState"></param>
  ''' <remarks>
  ''' This function should not be called by a StateTransition function, but instead should
  ''' always be called by the state machine or state object directly. However, it can
  ''' otherwise be called by entities outside of the code used exclusively by the state
  ''' machine itself.
  ''' </remarks>
  Friend Sub SetNextState(ByVal NextState As String)

    ' *** handle end state operations ***
    If (Not (Me.m_CurrentState Is Nothing)) AndAlso (Me.m_CurrentState.ToString = Me.m_EndStateKey) Then
      ' Once in the EndState, a repeated transition to the EndState is a no-op. Any other target
      ' throws until Reset clears the current state.
      If NextState = Me.m_EndStateKey Then
        ' * setting final state twice is OK, do not prevent this *
        Return
      Else
        Throw New StateException("InvalidState")
      End If
    End If

    ' *** do the state change ***

    ' set the next state, include provision for multiple calls to the end state
    ' An unknown name throws from GetState before the assignment, so the current state stays
    ' as it was and no monitor or EnterState call happens.
    Me.m_CurrentState = Me.GetState(NextState)

    ' signal that a state transition has occurred
    If m_TraceSwitch.OnStateTransition Then
      Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.StateTransition, Me, Nothing, Nothing, Nothing), "StateCoder")
    End If

    ' call the state transition indicator function that all user implementations should
    ' now also recognize
    If Me.m_StateTransitionCall IsNot Nothing Then
      ' The monitor gets the requested name, not the State object.
      Me.m_StateTransitionCall(NextState)
    End If

    ' indicate entry into a new state
    CallCurrentEnterState()

  End Sub


  ' *** methods and properties for handling state machine data ***

  ''' <summary>
  ''' This function sends a message to a state machine that has been initialized but not started. If
  ''' the state machine has not been returned from its InitialState to its EndState (the abort method
  ''' will do this) or if this is the initial message for this state machine, then the message object
  ''' for the start message is passed on. You can substitute some other object when running a state
  ''' machine in a polling mode. The first message does not necessarily have to be the start message
  ''' for a state machine.
  ''' </summary>
  ''' <param name="msg"></param>
  ''' <remarks></remarks>
  Protected Overridable Sub SendMessage(ByVal msg As Object, ByVal source As IMessageSource)
    ' The current state must already be set. This base version never enters the InitialState
    ' itself, and with no current state the call raises a NullReferenceException.
    If m_TraceSwitch.OnMessageReceived Then
      Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.MessageReceived, Me, msg, source, Nothing), "StateCoder")
    End If

    ' always call start message first, only once
    Me.m_CurrentState.MessageReceived(msg, source)

  End Sub

  ' The LastException should only be used inside of an abort state for handling special processing as required.
  Friend m_LastException As Exception
  Public Overridable Property LastException() As System.Exception
    Get
      Return Me.m_LastException
    End Get
    Set(ByVal Value As System.Exception)
      Me.m_LastException = Value
    End Set
  End Property

  ''' <summary>
  ''' This method directs the state machine to handle an exception. In general, this method
  ''' is not typically needed or called, use the SetException method of state machines instead.
  ''' </summary>
  ''' <param name="ex"></param>
  ''' <remarks></remarks>
  Protected Overridable Sub SendException(ByVal ex As Exception)

    ' The state always receives the exception first. Only after that can the machine be forced
    ' to the EndState.
    If m_TraceSwitch.OnExceptionReceived Then
      Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.ExceptionReceived, Me, Nothing, Nothing, ex), "StateCoder")
    End If

    ' pass on exception as a message to the state object
    Me.m_CurrentState.ExceptionReceived(ex)

    ' always abort on abort exceptions
    If TypeOf (ex) Is StateAbortException AndAlso (Me.m_InitializationFlags And StateMachineFlags.ForceEndStateOnAbort) <> 0 Then
      ' The forced end needs both a StateAbortException and the ForceEndStateOnAbort flag.
      Me.SetNextState(Me.m_EndStateKey)
      ' This is set after the transition, so ReachedEndState handlers run by that transition
      ' still see m_Aborting as False.
      Me.m_Aborting = True
    End If

  End Sub

  ''' <summary>
  ''' This method directs the state machine to return back to the InitialState even if
  ''' it is in the process of moving forward to the EndState. This method is more
  ''' abrupt than the SetException method of a state and is intended to be overridden
  ''' if specialized processing is need to abort the state machine consistently. Note
  ''' that certain states are basic abort states and as such can be used to abort
  ''' without executing the actions unconditionely present in a transition (things that
  ''' happen when leaving an abort safe state).
  ''' </summary>
  ''' <remarks></remarks>
  Public Overridable Sub AbortStateMachine()

    ' if already machine done, then ignore the abort
    If (Me.m_InEndState = True) Then
      ' After the EndState, an abort neither sends the exception to the state nor sets
      ' m_Aborting.
      Return
    End If

    ' create an abort exception that
    Me.SendException(New StateAbortException)

    ' mark event processing as halted
    Me.m_Aborting = True

  End Sub

  ' the state machine itself provides no message
  Public Overridable Function RetrieveMessage() As Object Implements IMessageSource.RetrieveMessage
    ' The machine as a message source carries no payload. Consumers use MessageReadySignal and
    ' MessageReady instead.
    Return Nothing
  End Function


  ' *** methods and objects for determining when end state processing is possible **

  ''' <summary>
  ''' This event is used by various synchronous operations to indicate what the state
  ''' of the condition monitored by this source is.
  ''' </summary>
  ''' <value></value>
  ''' <remarks></remarks>
  Public ReadOnly Property MessageReadySignal() As System.Threading.WaitHandle Implements IMessageSource.MessageReadySignal
    Get
      ' The handle is created lazily under the shared lock, starting in the current end-state
      ' condition, so a waiter that arrives after the end does not block. Re-registering for
      ' finalization reverses the SuppressFinalize of an earlier Dispose when a new handle is
      ' created afterwards.
      SyncLock StateMachineBase.synchandle
        If Me.m_EndStateEvent Is Nothing Then
          Me.m_EndStateEvent = New ManualResetEvent(Me.m_InEndState)
          GC.ReRegisterForFinalize(Me)
        End If
      End SyncLock
      Return Me.m_EndStateEvent
    End Get
  End Property
  Private m_EndStateEvent As ManualResetEvent

  ''' <summary>
  ''' This property returns a signal indicating when the state machine
  ''' has reached the EndState and is awaiting processing.
  ''' </summary>
  ''' <value></value>
  ''' <remarks>
  ''' This property is marked Overridable so that implementations can return
  ''' information about the execution of the state machine in threading requirements.
  ''' This dependency can be used to indicate that further state execution is
  ''' prevented or paused/halted until the marked event occurs.
  ''' </remarks>
  Public Overridable ReadOnly Property MessageReady() As Boolean Implements IMessageSource.MessageReady
    Get
      ' True only while in the EndState. Together with the OneShot flag, the machine signals
      ' once per run.
      Return Me.m_InEndState
    End Get
  End Property

  Public Overridable Property WaitExpiration() As System.DateTime Implements IMessageSource.WaitExpiration
    Get
      Return Me.m_WaitExpiration
    End Get
    Set(ByVal Value As System.DateTime)
      Me.m_WaitExpiration = Value
    End Set
  End Property

  Public Overridable ReadOnly Property Flags() As MessageSourceFlags Implements IMessageSource.Flags
    Get
      ' OneShot: a machine completes once per run and is not re-armed except by Reset.
      Return MessageSourceFlags.OneShot
    End Get
  End Property


  ' *** storage for the various types of state machines ***

  ' hash table holding pointers to all state objects requried by state machine
  Friend m_States As Hashtable

  ' identify states uniquely for particular operations
  Friend m_InitialStateKey As String
  Friend m_EndStateKey As String

  ' current state manager for this state machine 
  Friend m_CurrentState As State

  ' indicates that the current state is the predefined end state,
  Friend m_InEndState As Boolean

  ' callback used to monitor the state transitions of this machine
  Friend m_StateTransitionCall As StateTransition

  ' initialization flags determine how a state machine works under various circumstances
  Friend m_InitializationFlags As StateMachineFlags

  ' wait expiration time 
  Friend m_WaitExpiration As DateTime

  ' internal to object, indicates that object is performing an abort operation and 
  ' should stop processing soon
  Friend Shared m_TraceSwitch As New SCTraceSwitch
  ''' <summary>
  ''' m_Aborting is set by the abort paths and is cleared only by Reset. The trace switch above is
  ''' Shared, so one trace level applies to every machine.
  ''' </summary>
  Friend m_Aborting As Boolean


  ' *** methods for handling intialization of state machine innards ***

  ' retrieve a state object from the hash table, use dynamic initialization logic here
  Protected Friend Overridable Function GetState(ByVal StateName As String) As State

    ' virtual state machine implementation
    Dim ThisState As State = Me.m_States(StateName)
    ' The Hashtable indexer returns Nothing for a missing key rather than throwing, hence the
    ' explicit check. A Nothing StateName makes the indexer throw ArgumentNullException instead.
    If ThisState Is Nothing Then
      Throw New StateException("InvalidState")
    End If

    Return ThisState

  End Function

  ' preinitialized state table for dynamic classes
  Private Sub InitializeStateTable(ByVal States() As State)

    Dim MyState As State
    Dim StateName As String

    ' create new hash table for the initial values
    Me.m_States = New Hashtable

    ' dynamic implmentations use the first and last state objects as the InitialState and EndState
    ' note that the end state be implemented as an abort state to avoid execution of special processing
    ' code not appropriate for a state object that is not reachable.
    Me.m_InitialStateKey = States(0).ToString()
    ' Keys come from ToString, so each state's ToString must be unique and must not change after
    ' initialization or lookups fail.
    Me.m_EndStateKey = States(UBound(States)).ToString()

    For Each MyState In States

      ' give each state machine information to support it (use shared ThreadInfo object
      MyState.SetMachine(Me)

      ' setup the hash table with the initial state of each object
      StateName = MyState.ToString()
      If Me.m_States.ContainsKey(StateName) Then
        ' Names are compared with the default Hashtable comparer, which is case-sensitive.
        Throw New StateException("DuplicateStateName")
      Else
        Me.m_States.Add(StateName, MyState)
      End If

    Next

  End Sub

  ' *** additional methods for static implementations - open to pruning ***

  ' initialize attributes for translated state machines / machines with data
  Private Sub InitializeStateTable()

    ' *** !!! totally deprecated !!! ***

    ' used to get state operating data from attributes
    Dim Attrib As Attribute
    Dim CoreAttrib As ContainsStateAttribute

    ' used to scan the class for attributes
    Dim AObject As Object
    Dim StateFlags As Integer

    ' represent the current state object
    Dim MyState As State

    ' name of the current state object
    Dim StateName As String

    ' used to scan all attributes related to state machine data
    Dim StateClassType As Type = Me.GetType()

    ' create new hash table for the initial values
    Me.m_States = New Hashtable
    ' Nothing compares equal to "" in Visual Basic string comparison, so the first
    ' initial-flagged and end-flagged states pass the checks below.
    Me.m_InitialStateKey = Nothing
    Me.m_EndStateKey = Nothing

    ' add the attributes into the hashtable for future reference
    For Each AObject In StateClassType.GetCustomAttributes(True)

      ' ignore standard attributes
      Attrib = CType(AObject, Attribute)
      If Not (TypeOf (Attrib) Is ContainsStateAttribute) Then
        Continue For
      End If

      CoreAttrib = CType(Attrib, ContainsStateAttribute)
      ' Reset for each attribute so no value from the previous attribute reaches the Select
      ' below.
      StateFlags = 0
      MyState = CoreAttrib.LoadStateObject(StateFlags, Me)

      ' get the state machine name
      StateName = MyState.GetType.Name

      ' does the initial state entry already exist in machine?
      If Me.m_States.ContainsKey(StateName) Then
        Throw New StateException("DuplicateStateName")
      End If

      ' record the initial and end states for future use
      Select Case StateFlags

        ' processing for initial state objects
        Case 1
          ' A second initial-flagged state throws.
          If Not (Me.m_InitialStateKey = "") Then
            Throw New StateException("BadInitialState")
          End If
          Me.m_InitialStateKey = StateName

        ' processing for final state objects
        Case 2
          If Not (Me.m_EndStateKey = "") Then
            Throw New StateException("BadEndState")
          End If
          Me.m_EndStateKey = StateName

      End Select

      ' A throw above leaves the table partially filled and the machine unusable.
      Me.m_States.Add(StateName, MyState)

    Next

  End Sub


  ' *** private methods ***

  ' cannot be called with params
  Protected Sub New()

  End Sub


  ' ** sync object to handle ending states and sending messages correctly
  Private Shared synchandle As New StringBuilder("$X")

  ' create logic to rasie an end state event to support custom paradigms
  Protected Overridable Sub RaiseEndStateEvent(ByVal sender As StateMachineBase)

    ' this the non-control (console/windows app/dll app standard version)
    RaiseEvent ReachedEndState(sender)

    ' useful link
    'http://msdn.microsoft.com/vstudio/previous/2003/tryitout/programmingsamples/thread/default.aspx#s13

  End Sub


  ' *** overrides, etc ***

  ''' <summary>
  ''' This method returns a string represent for the state machine
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function ToString() As String
    ' With no Name set, only the type name is shown, for example "MyMachine"; otherwise
    ' "MyMachine (name)".
    If Me.Name Is Nothing Then
      Return Me.GetType.Name
    Else
      Return Me.GetType.Name & " (" & Me.m_Name & ")"
    End If
  End Function


  ' *** static state machine trace switch settings ***

  ''' <summary>
  ''' This function sets the trace level that is used when monitoring state machine
  ''' like progress throughout code.
  ''' </summary>
  ''' <param name="options"></param>
  ''' <remarks>
  ''' Tracing code is provided throughout the source code in order
  ''' to pinpoint when certain events, exceptions and processing occurs. A trace switch
  ''' allows you to control what types and less of data are logged. You can set a
  ''' trace level in code or via XML in the application configuration file (myapp.config).
  ''' There are four TraceOptions that can be used in combination:<UL>
  ''' <LI><tt>Off</tt> deactives the tracing level (default level)</LI>
  ''' <LI><tt>Errors</tt> outputs only serious errors to the log.</LI>
  ''' <LI><tt>Warnings</tt> outputs just warnings.</LI>
  ''' <LI><tt>Informational</tt> outputs significant events that happen 
  ''' when running correctly.</LI>
  ''' <LI><tt>Verbose</tt> outputs all possible trace data.</LI>
  ''' <LI><tt>OutputAll</tt> outputs all trace information, this
  ''' combined TraceOptions = (Errors + Warnings + Informational + Verbose).</LI>
  ''' </UL>
  ''' Setting the Verbose and Informational together is useful for debugging. 
  ''' Alternatively, setting Errors and Warnings only can be used on a production machine,
  ''' this is the practical equivalent of turning tracing off. 
  ''' </remarks>
  ''' <example>
  ''' <code>
  ''' StateMachineBase.SetTraceLevel(SCTraceSwitch.TraceOptions.Verbose Or TraceOptions.Errors)
  ''' </code>
  ''' or don't code it at all, but add the following section to the config file:
  ''' <code>
  ''' &lt;configuration&gt;
  '''   &lt;system.diagnostics&gt;
  '''     &lt;switches&gt;
  '''       &lt;add name="StateCoderSwitch" value="0,1,3,7"/&gt;
  '''     &lt;/switches&gt;
  '''   &lt;/system.diagnostics&gt;
  ''' &lt;/configuration&gt;
  ''' </code>
  ''' </example>
  ''' <seealso cref="System.TraceSwitch">System.TraceSwitch</seealso>
  Protected Shared Sub SetTraceLevel(ByVal options As SCTraceSwitch.TraceOptions)
    ' The switch is Shared, so this changes tracing for every machine in the process.
    m_TraceSwitch.Level = options
  End Sub


  ' *** instance management tooling - NOT OPEN FOR COMMENT *** 

  ' title id for this state machine
  Dim m_Name As String

  Property Name() As String
    Get
      Return m_Name
    End Get
    Set(ByVal Value As String)
      m_Name = Value
    End Set
  End Property

  ' support for Dispose method
  Public Sub Dispose()

    SyncLock Me

      ' removed unmanaged resources
      If Me.m_EndStateEvent IsNot Nothing Then
        ' Clearing the reference means a later MessageReadySignal read creates a fresh handle
        ' instead of returning a closed one.
        Me.m_EndStateEvent.Close()
        Me.m_EndStateEvent = Nothing
      End If

    End SyncLock

    ' release managed resources
    If Not (Me._license Is Nothing) Then
      Me._license.Dispose()
      Me._license = Nothing
    End If

    ' suppress finalization
    GC.SuppressFinalize(Me)

  End Sub

  ' license control for this custom object
  Private _license As License = Nothing

End Class
