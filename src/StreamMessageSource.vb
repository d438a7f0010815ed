Imports System.IO
Imports System.Threading

''' <summary>
''' This class provides basic mechanisms for handling stream IO based messages for usage within
''' the StateCoder implementation in a less generic fashion. See the Asynchronous IO sample
''' for specific usage information.
''' </summary>
Public Class StreamMessageSource
  Inherits MarshalByRefObject
  Implements IMessageSource, IDisposable

  ' *** underlying reference to stream that is used as the message source ***
  Private m_InternalStream As Stream
  ''' <summary>
  ''' A non-Nothing value means a read or write is outstanding. Only one operation at a time is
  ''' allowed.
  ''' </summary>
  Private m_CurrentAsync As IAsyncResult

  ' do not allow default constructor to be specified
  Public Sub New(ByVal WrapsStream As Stream)
    MyBase.New()
    Me.m_InternalStream = WrapsStream
  End Sub


  ' *** methods and objects for realizing an IMethodSource interface for a stream ***

  ' typical callbacks for async IO
  Private m_PrivateWaitObject As WaitHandle
  Private Sub AsyncReadCallbackFunction(ByVal ar As IAsyncResult)
    ' A synchronous completion is ended once, by BeginRead after it stored the operation; the
    ' stream's own call before that is passed over.
    If ar.CompletedSynchronously AndAlso ar IsNot Me.m_CurrentAsync Then Return
    Try
      ' Cleared at each completion so RetrieveMessage reports only the most recent operation's
      ' failure.
      Me.m_ExceptionMessage = Nothing
      ' EndRead returns 0 at end of stream.
      Me.m_BytesTransferred = Me.m_InternalStream.EndRead(ar)
    Catch ex As Exception
      Me.m_ExceptionMessage = ex
    End Try
    ' Cleared after the results are stored, so MessageReady turns True only once BytesRead and
    ' the exception are current. The lock waits for BeginRead to have stored the operation.
    SyncLock Me
      Me.m_CurrentAsync = Nothing
    End SyncLock

  End Sub
  Private Sub AsyncWriteCallbackFunction(ByVal ar As IAsyncResult)
    If ar.CompletedSynchronously AndAlso ar IsNot Me.m_CurrentAsync Then Return
    Try
      Me.m_ExceptionMessage = Nothing
      Me.m_InternalStream.EndWrite(ar)
    Catch ex As Exception
      Me.m_ExceptionMessage = ex
    End Try
    SyncLock Me
      Me.m_CurrentAsync = Nothing
    End SyncLock
  End Sub


  ' handling for last endread command
  Private m_BytesTransferred As Integer
  Public ReadOnly Property BytesRead() As Integer
    Get
      Return Me.m_BytesTransferred
    End Get
  End Property

  ' direct access to the internal stream for advanced manipulation
  Public ReadOnly Property InternalStream() As Stream
    Get
      Return Me.m_InternalStream
    End Get
  End Property

  ' needed to start the async read process - only executed by machine itself
  Public Sub BeginRead(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Count As Integer)

    ' objects protected from external concurrency with two cases - illegal activity in state machine
    If Me.m_InternalStream Is Nothing Then
      Throw New StateException("WrappedObjectMissing")
    End If
    ' Starting a read or write while one is outstanding throws AsyncInProgress.
    If Not (Me.m_CurrentAsync Is Nothing) Then
      Throw New StateException("AsyncInProgress")
    End If

    ' the callback clears the operation only after it has been stored here
    SyncLock Me
      Me.m_CurrentAsync = Me.m_InternalStream.BeginRead(Buffer, Offset, Count, AddressOf Me.AsyncReadCallbackFunction, Nothing)

      ' this is the synchronous shortcut case - state machine must handle two different pathways
      If Me.m_CurrentAsync.CompletedSynchronously Then
        Me.AsyncReadCallbackFunction(Me.m_CurrentAsync)
      End If
    End SyncLock

  End Sub

  ' needed to write to the stream
  Public Sub BeginWrite(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Count As Integer)

    ' objects protected from external concurrency with two cases - illegal activity in state machine
    If Me.m_InternalStream Is Nothing Then
      Throw New StateException("WrappedObjectMissing")
    End If
    ' Reads and writes share m_CurrentAsync, so a write cannot start while a read is pending.
    If Not (Me.m_CurrentAsync Is Nothing) Then
      Throw New StateException("AsyncInProgress")
    End If

    ' the callback clears the operation only after it has been stored here
    SyncLock Me
      Me.m_CurrentAsync = Me.m_InternalStream.BeginWrite(Buffer, Offset, Count, AddressOf Me.AsyncWriteCallbackFunction, Nothing)

      ' this is the synchronous shortcut case - state machine must handle two different pathways
      If Me.m_CurrentAsync.CompletedSynchronously Then
        Me.AsyncWriteCallbackFunction(Me.m_CurrentAsync)
      End If
    End SyncLock

  End Sub

  Public ReadOnly Property MessageReady() As Boolean Implements IMessageSource.MessageReady
    Get
      ' With nothing outstanding, the source counts as ready. An operation is outstanding until
      ' its callback has stored the results.
      Return Me.m_CurrentAsync Is Nothing
    End Get
  End Property

  Public ReadOnly Property MessageReadySignal() As System.Threading.WaitHandle Implements IMessageSource.MessageReadySignal
    Get
      If Me.m_CurrentAsync Is Nothing Then
        ' While idle, an already-signaled event is returned so waiters pass at once. It is made
        ' once and kept until an operation starts.
        If Me.m_PrivateWaitObject Is Nothing Then Me.m_PrivateWaitObject = New ManualResetEvent(True)
        Return Me.m_PrivateWaitObject
      Else
        If Not (Me.m_PrivateWaitObject Is Nothing) Then
          Me.m_PrivateWaitObject.Close()
          Me.m_PrivateWaitObject = Nothing
        End If
        ' While an operation is pending, the stream's own handle is returned; it is signaled on
        ' completion.
        Return Me.m_CurrentAsync.AsyncWaitHandle
      End If
    End Get
  End Property

  Public ReadOnly Property Flags() As MessageSourceFlags Implements IMessageSource.Flags
    Get
      ' AutoDispose is not set, so StateMachine does not dispose this source when its sources
      ' are replaced.
      Return MessageSourceFlags.None
    End Get
  End Property

  Public Property WaitExpiration() As System.DateTime Implements IMessageSource.WaitExpiration
    Get

    End Get
    Set(ByVal Value As System.DateTime)
      ' do nothing
    End Set
  End Property

  ' encapsulate exception message
  Private m_ExceptionMessage As Exception
  Public Function RetrieveMessage() As Object Implements IMessageSource.RetrieveMessage
    ' Returns the exception from the last completion, or Nothing on success. Read data is in the
    ' caller's buffer and the count is in BytesRead.
    Return Me.m_ExceptionMessage
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    If Not (Me.m_PrivateWaitObject Is Nothing) Then
      Me.m_PrivateWaitObject.Close()
    End If
    If Not (Me.m_InternalStream Is Nothing) Then
      ' Dispose also closes the wrapped stream, so the stream must not be used afterwards.
      Me.m_InternalStream.Close()
    End If
    GC.SuppressFinalize(Me)
  End Sub

End Class
