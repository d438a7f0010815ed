Imports System.Threading
''' <summary>This class is meant like a Singleton class, but SM would like to reuse the Wait handles for efficiency reasons. To avoid
''' reuse errors, we will not have public code have direct access to this class, and the state machine code will make sure out of this
''' class handles are reused when more than one call. This class is not meant to be called by any external program
''' </summary>
Public Class AlwaysSignaledWaitHandle

    ''' <summary>
    ''' One event is shared by every caller of Handle. It is created on first use and never closed
    ''' in this class.
    ''' </summary>
    Private Shared m_Waithandle As ManualResetEvent

    ''' <summary>Returns a waithandle that is always signaled.
    '''  Access this property immediately when required, and do not store it
    '''  reference because another call to this object will signal a different
    '''  waithandle. This method allowes reuse of the waithandle without
    '''  creating one for every call needed</summary>
    Public Shared ReadOnly Property Handle() As WaitHandle
        Get
            ' The first access creates the event already signaled, so that path needs no Set call.
            If m_Waithandle Is Nothing Then
                m_Waithandle = New ManualResetEvent(True)
            Else
                ' Later accesses call Set again, so a caller that reset the shared event gets it
                ' signaled back on the next read of Handle.
                m_Waithandle.Set()
            End If
            Return m_Waithandle
        End Get
    End Property
End Class

''' <summary>Object that never has to wait (always returns True for each call)
''' Use it in the WaitAllMessages when unconditional "call back" from 
''' the state machine is required
''' </summary>
Public NotInheritable Class AlwaysSignaledMessageSource
    Implements IMessageSource
    Private m_WaitHandle As AlwaysSignaledWaitHandle

    Public Sub New()
        m_WaitHandle = New AlwaysSignaledWaitHandle
    End Sub

    ''' <summary>Get returns True only if the source has an object
    '''  ready. See MessageReady property</summary>
    Public ReadOnly Property MessageReady() As Boolean Implements IMessageSource.MessageReady
        Get
            Return True
        End Get
    End Property

    ''' <summary>This is a waithandle that will be signaled
    '''  when the state of the MessageReady() function changes to True</summary>
    Public ReadOnly Property MessageReadySignal() As System.Threading.WaitHandle Implements IMessageSource.MessageReadySignal
        Get
            ' MessageReady is always True, so any wait on this shared handle returns at once.
            Return AlwaysSignaledWaitHandle.Handle
        End Get
    End Property

    ''' <summary>Retrieves an object, returns null references. If it is called
    '''  when MessageReady function returns False the result is unexpected
    '''  The behaviour is individually defined in each case</summary>
    Public Function RetrieveMessage() As Object Implements IMessageSource.RetrieveMessage
        ' No payload is carried; the wake-up itself is the message.
        Return Nothing
    End Function

    Public Property WaitExpiration() As Date Implements IMessageSource.WaitExpiration
        Get
            ' Always reports DateTime.MinValue; the setter discards any assigned value.
            Return DateTime.MinValue
        End Get
        Set(ByVal value As Date)

        End Set
    End Property

    ReadOnly Property Flags() As MessageSourceFlags Implements IMessageSource.Flags
        Get
            Return MessageSourceFlags.None
        End Get
    End Property
End Class
