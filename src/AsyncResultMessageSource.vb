Imports System.Threading

''' <summary>Use this class when dealing with System.IAsyncResult classes.
''' Start the opertion AsyncOperation() with the proper callback delegate, and
''' use this class to limit the opertion of the state machine
''' </summary>
''' <remarks>Usage of this class is as follows:
'''  create an instance of this class in the system function where the
''' messagesource is parameter of one of the function
''' at that point in the code you need to
''' create an instance of the statemahine which will start immediately, so it must be
''' in state await messages, let's call it StopMachine()
''' </remarks>
Public Class AsyncResultMessageSource
    Implements IMessageSource, System.IDisposable
    Private m_WaitExpiration As DateTime
    Private m_AsyncResult As IAsyncResult
    'used to emulate a single abstract callback function (it emulates a delegate,
    'with support of inheritence).  It works just like any other delegate method
    'All AsyncResultMessageSource objects will be linked to the real
    ' callback delegates
    Private Shared MessageSources As New ArrayList

    Public Sub New(ByVal [Async] As IAsyncResult)
        ' Every member dereferences m_AsyncResult, so Nothing is rejected here.
        If [Async] Is Nothing Then
            Throw New StateException("InvalidParameterValue")
        End If
        Me.m_AsyncResult = [Async]
        ' Registering in the shared list lets InternalAsyncCallbackFunction find this instance. It
        ' stays listed until Dispose.
        SyncLock MessageSources.SyncRoot
            MessageSources.Add(Me)
        End SyncLock
    End Sub

    Public Overridable Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
        Try
            ' Removing an instance that is not listed does nothing, and any exception is
            ' swallowed, so Dispose can be called more than once.
            SyncLock MessageSources.SyncRoot
                MessageSources.Remove(Me)
            End SyncLock
        Catch
        End Try
    End Sub

    Public Overridable Function RetrieveMessage() As Object Implements IMessageSource.RetrieveMessage
        ' The message is the IAsyncResult itself, so the receiver can pass it to the matching End
        ' method.
        Return m_AsyncResult
    End Function

    Public ReadOnly Property MessageReady() As Boolean Implements IMessageSource.MessageReady
        Get
            ' When neither flag is set, the Get ends without a Return and yields False.
            If m_AsyncResult.CompletedSynchronously Or _
            m_AsyncResult.IsCompleted Then Return True
        End Get
    End Property

    ''' <summary>This is a waithandle that will be signaled
    '''  when the state of the MessageReady() function changes to True</summary>
    Public ReadOnly Property MessageReadySignal() As System.Threading.WaitHandle Implements IMessageSource.MessageReadySignal
        Get
            ' A synchronously completed operation is reported through the shared always-signaled
            ' handle instead of the result's own AsyncWaitHandle.
            If m_AsyncResult.CompletedSynchronously Then Return AlwaysSignaledWaitHandle.Handle
            Return m_AsyncResult.AsyncWaitHandle
        End Get
    End Property

    ''' <summary>
    ''' Pass this delegate as the callback when starting the operation. It routes each completion to
    ''' the registered source that holds the same IAsyncResult.
    ''' </summary>
    Public Shared Function GetAsyncCallbackFunction() As AsyncCallback
        Return AddressOf InternalAsyncCallbackFunction
    End Function

    Private Shared Sub InternalAsyncCallbackFunction(ByVal ar As IAsyncResult)
        Dim parentobject As AsyncResultMessageSource
        ' Matching is by reference. Only the first registered source holding this exact result is
        ' called. A completion whose source has not been constructed yet, or was already disposed,
        ' reaches no instance. The list is walked under its lock, as New and Dispose change it.
        SyncLock MessageSources.SyncRoot
            For Each parentobject In MessageSources
                'out of the list in MessageSources, look for the object that 
                'is using the fired asynchronous mechanism and dispatch the event
                'to the proper class instance
                If parentobject.m_AsyncResult Is ar Then
                    parentobject.AsyncCallbackFunction(ar)
                    Exit For
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>Use this function in your inheriting class to place some
    '''  code here that would be executed when the Callback function is called
    '''  CallbackFunction() already handles checking ar and generating the proper
    '''  call (the dispatch in InternalAsyncCallbackFunction()) so just
    '''  write extra code here if needed and this class' Flags property
    '''  will ensure that the object is disposed when the Async operation is 
    ''' finished. Note that for this class to work you have to first start the 
    '''  asynchronous operation and then pass the System.IAsyncResult to the callback</summary>
    Public Overridable Sub AsyncCallbackFunction(ByVal ar As IAsyncResult)


    End Sub

    Public Overridable Property WaitExpiration() As Date Implements IMessageSource.WaitExpiration
        Get
            Return Me.m_WaitExpiration
        End Get
        Set(ByVal value As Date)
            Me.m_WaitExpiration = value
        End Set
    End Property

    Public Overridable ReadOnly Property Flags() As MessageSourceFlags Implements IMessageSource.Flags
        Get
            ' These flags are fixed: one message per source, whatever the subclass does.
            Return MessageSourceFlags.OneShot Or MessageSourceFlags.AutoDispose
        End Get
    End Property
End Class
