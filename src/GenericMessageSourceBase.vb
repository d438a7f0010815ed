Imports System.Threading
Partial Public MustInherit Class GenericMessageSourceBase
    Implements System.IDisposable, IMessageSource
    ''' <summary>
    ''' Created on the first read of MessageReadySignal. Until then SetExistingWaitHandle does
    ''' nothing, and the state is taken from MessageReady when the event is created.
    ''' </summary>
    Private m_WaitHandle As ManualResetEvent
    Private m_WaitExpiration As Date
    Public MustOverride Function RetrieveMessage() As Object Implements IMessageSource.RetrieveMessage
    Public MustOverride ReadOnly Property MessageReady() As Boolean Implements IMessageSource.MessageReady
    Private m_MessageSourceFlags As MessageSourceFlags = MessageSourceFlags.None

    ''' <summary>Use this method to set the status of the m_WaitHandle object
    '''  This should be called every time the "MessageReady" property changes
    '''  value. It's unnecessary to set this to True each time a message is sent to the 
    '''  state machine if the message ready property is already True</summary>
    Protected Sub SetExistingWaitHandle(ByVal signaled As Boolean)
        If m_WaitHandle IsNot Nothing Then
            If signaled Then
                m_WaitHandle.Set()
            Else
                m_WaitHandle.Reset()
            End If
        End If
    End Sub

    Public Sub New()
    End Sub

    Public Overridable Sub Dispose() Implements System.IDisposable.Dispose
        GC.SuppressFinalize(Me)
        If Not m_WaitHandle Is Nothing Then
            ' Closes the event only if MessageReadySignal was ever read. Clearing the reference
            ' keeps later calls from using the closed event.
            m_WaitHandle.Close()
            m_WaitHandle = Nothing
        End If
    End Sub

    ''' <summary>This is a waithandle that will be signaled
    '''  when the state of the MessageReady() function changes to True</summary>
    Public ReadOnly Property MessageReadySignal() As System.Threading.WaitHandle Implements IMessageSource.MessageReadySignal
        Get
            ' A caller holding this event sees it brought into line with MessageReady on every
            ' read of the property.
            If m_WaitHandle Is Nothing Then
                'If there is no waithandle, return a one that is already signaled
                If MessageReady Then
                    ' When a message is already ready, the shared always-signaled handle is
                    ' returned and no private event is created, so the next read makes this check
                    ' again.
                    Return AlwaysSignaledWaitHandle.Handle
                End If
                ' The event starts unsignaled here, so a waiter blocks until
                ' SetExistingWaitHandle(True).
                m_WaitHandle = New ManualResetEvent(MessageReady)
            Else
                'If there is an existing waithandle we might need to signal it or reset it
                SetExistingWaitHandle(MessageReady)
            End If
            ' A message that arrived while the event was made or reset above still signals it.
            If MessageReady Then m_WaitHandle.Set()
            Return m_WaitHandle
        End Get
    End Property

    ''' <summary>This function gets called to get the timer assigned for the
    ''' next wait period</summary>
    Public Overridable Property WaitExpiration() As Date Implements IMessageSource.WaitExpiration
        Get
            Return m_WaitExpiration
        End Get
        Set(ByVal value As Date)
            m_WaitExpiration = value
        End Set
    End Property

    Private ReadOnly Property Flags() As MessageSourceFlags Implements IMessageSource.Flags
        Get
            Return SourceFlags
        End Get
    End Property

    Public Overridable Property SourceFlags() As MessageSourceFlags
        Get
            Return m_MessageSourceFlags
        End Get
        Set(ByVal value As MessageSourceFlags)
            m_MessageSourceFlags = value
        End Set
    End Property
End Class
