Public NotInheritable Class ManualMessageSource
    Inherits GenericMessageSourceBase

    ''' <summary>Stores the queued messages.  Use a FIFO, First IN, First Out stack mechanism to mange
    '''  the queue</summary>
    Private m_Messages As Queue

    ''' <summary>Creates an instance of the ManualMessageClass object</summary>
    ''' <remarks>Creates the instance of the MessageQueue object which in turn will be used
    ''' by this class as a queing mechanism</remarks>
    Public Sub New()
        ' The synchronized wrapper lets SendMessage run on any thread while the machine dequeues.
        Me.m_Messages = Queue.Synchronized(New Queue())
    End Sub

    Public Overrides ReadOnly Property MessageReady() As Boolean
        Get
            Return Me.m_Messages.Count > 0
        End Get
    End Property


    Public Overrides Function RetrieveMessage() As Object

        ' When the queue is empty the function returns Nothing.
        If Me.m_Messages.Count > 0 Then Return Me.m_Messages.Dequeue
    End Function

    ''' <summary>Sends a message to the state machine</summary>
    ''' <param name="obj">Pointer to a structure or object that has to be passed to the
    '''  state machine. It can not contain a null reference</param>
    ''' <remarks>This method can be used to signal the state machine that the message is ready when the 
    '''  value of the message.  The user can retrieve the message at a
    '''  later time once the state machine is not busy. In particular it is possible 
    '''  to send the message from the same thread as the state machine.
    '''  Be wary that any message coming in might spawn additional messages that are
    '''  sent via this object and that might end up in a circuar loop.
    '''  </remarks>
    Public Sub SendMessage(ByVal obj As Object)
        ' Nothing is rejected, so a Nothing result from RetrieveMessage only means the queue was
        ' empty.
        If obj Is Nothing Then Throw New StateException("IllegalParameterValue")
        Me.m_Messages.Enqueue(obj)
        ' RetrieveMessage never resets the event. The next read of MessageReadySignal brings it
        ' back in line with MessageReady.
        SetExistingWaitHandle(True)
    End Sub
End Class
