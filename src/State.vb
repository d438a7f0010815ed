''' <summary>Class used to define states. The states should, in theory, have no state variable but
''' implement only the protected or public variables derived from this class. For each call in, the state code
'''  must not use more time than that required to service the call. In particualr, after
'''  a call, the state code executes and then relinquishes control. A particular state must start an asynchronous
'''  state for each asynchronous task that needs to be process, attaching a message source object to it, and
'''  needs to move as quickly as possible to an await message state which can be exited only when
'''  the message ending the asynchro process is received. If the state entered is final the state
'''  machine object disappears. Note that FinalState and InitializationState can not be
'''  aborted, while all the other states get aborted immediately.
'''  The state class defines two methods that are overridden in the
'''  derived class used to implement states: EnterState and MessageReceived.
'''  The MessageReceived() function takes as input the message contained in the message source of the
'''  State machine, must clean up the message source and perform an operation. The opration might bring
'''  the statemachine object into a new state. The sequence activation is as follows. Note that all
'''  the functions below are meant to be called by the state machine engine and not by the
'''  user code.  The user should never directly call one of these functions.
'''  </summary>
Public MustInherit Class State
    ''' <summary>
    ''' Set once, by the public constructor or by SetMachine.
    ''' </summary>
    Private m_Machine As StateMachineBase
    ''' <summary>The machine property is used by the class to let the class know what the class 
    ''' object is associated to.  If no association has been ever made the property will be set to nothing</summary>
    Protected Overridable ReadOnly Property Machine() As StateMachineBase
        Get
            Return m_Machine
        End Get
    End Property

    Friend Sub SetMachine(ByVal sm As StateMachineBase)
        ' A second association throws, so a State built with the Machine constructor cannot also
        ' be passed to SetMachine.
        If Me.m_Machine Is Nothing Then
            Me.m_Machine = sm
        Else
            Throw (New StateException("MachineSetTwice"))
        End If
    End Sub

    ''' <summary>Use this class to move to the next state after processing any initialization necessary from the state (not requiring an assynchronous operation)</summary>
    Protected Sub NextState(ByVal TheNextState As String)
        ' A Static local in an instance method is kept per State object, so each state has its own
        ' re-entry guard.
        Static insideexceptionreceived As Boolean
        ' While the machine is aborting, state changes are ignored.
        If Machine.m_Aborting Then Return
        Try
            m_Machine.SetNextState(TheNextState)
        Catch se As StateException
            ' A StateException raised again while ExceptionReceived runs aborts the machine
            ' instead of recursing. The default ExceptionReceived itself calls NextState.
            If insideexceptionreceived Then
                m_Machine.AbortStateMachine()
            Else
                'this variable avoid the possibility of not exiting at the right time
                insideexceptionreceived = True
                If StateMachineBase.m_TraceSwitch.OnExceptionReceived Then
                    Trace.WriteLine(New StateCoderTraceEvent(SCTraceSwitch.TraceOptions.ExceptionReceived, m_Machine, Nothing, Nothing, se), "StateCoder")
                End If
                ' If ExceptionReceived aborts the machine and does not return normally, the guard
                ' stays set for this state.
                ExceptionReceived(se)
                'This line is not reached if abort state machine was called in the 
                'exceptionreceived code
                insideexceptionreceived = False
            End If
        End Try
    End Sub

    ''' <remarks>Doesn't have to start the processing immediately, it can just set the state up.
    ''' Take in into consideration that it is possible that some asynchronous  method has been started
    ''' between the time that the previous SetNextState() call has been initiated and the moment that control
    ''' is returned to the FSM</remarks>
    Public Overridable Sub EnterState()
    End Sub

    ''' <remarks> Be as careful as possible in this class. Keep in mind that functions might be called
    ''' by multiple threads simultaneaously and guard against any use of this shared
    ''' variables/data so that consistency is guaranteed.
    ''' </remarks>
    Public Overridable Sub MessageReceived(ByVal message As Object, ByVal source As IMessageSource)
    End Sub

    ''' <summary>Called when the processing generates an exception. Clean-up here associated resources
    '''  The machine status converts to Aborting immediately after this methdos returns if no new 
    '''  state is assigned
    '''  If the exception is already exiting code in this method, or in the code spawned by it you
    '''  should call abortstatemachine() inside this method or the cycleengine will call it for you
    '''  immediately after returns control from this function</summary>
    ''' <remarks> Every machine is set up with a "Error Condition" state. Change
    ''' this state when the machine is started or expect a state machine not properly started error when moving
    ''' to the error condition state.
    ''' The ex object is the exception that caused the call to this exit state. Note that 
    ''' set next state can  thrown exceptions</remarks>
    Public Overridable Sub ExceptionReceived(ByVal ex As Exception)

       ' The exception is stored on the machine before moving to the end state, so it is still
       ' available there.
       m_Machine.LastException = ex
        'call and wait for abort to occur
        NextState(Machine.m_EndStateKey)
    End Sub


    Public Overrides Function ToString() As String
        ' The state name is the class name; DynamicState reports a given name instead.
        Return Me.GetType.Name
    End Function

    Public Sub New(ByVal Machine As StateMachineBase)
        Me.m_Machine = Machine
    End Sub

    ''' <summary>
    ''' Machine stays Nothing until SetMachine is called, and that call must come before NextState
    ''' or ExceptionReceived is used.
    ''' </summary>
    Protected Sub New()

    End Sub
End Class

''' <summary>Allows state names to be changed dynamically when the State object is instantiated.  Note that ToString function
''' can not be reimplemented for classes inheriting from this class. If you need to change the output of the ToString function
''' create another class inheriting this class and constain the behavoir</summary>
Public MustInherit Class DynamicState
    Inherits State
    Private m_StateName As String

    ''' <summary>
    ''' Uses the parameterless base constructor, so the machine must come from SetMachine.
    ''' </summary>
    Public Sub New(ByVal StateName As String)
        Me.m_StateName = StateName
    End Sub
    ''' <summary>
    ''' NotOverridable, so the name given at construction is always what ToString reports.
    ''' </summary>
    Public NotOverridable Overrides Function ToString() As String
        Return Me.m_StateName
    End Function
End Class
