#Region " Option Statements "

Option Explicit On
Option Strict On

#End Region


#Region " Public Interfaces "

''' <summary>
''' Provides a message for the IStateMachine.
''' </summary>
Public Interface IMessageSource

    ''' <summary>
    ''' Called only after MessageReady is true, while the thread's state call lock is held. Its
    ''' result goes to SendMessage together with this source. An exception thrown here reaches
    ''' the machine through SendException instead.
    ''' </summary>
    Function RetrieveMessage() As Object

    ''' <summary>
    ''' Must not be Nothing. A null handle, or a getter that throws, gets the owning machine
    ''' removed from its thread while the wait list is built. A handle shared by several sources
    ''' is waited on once.
    ''' </summary>
    ReadOnly Property MessageReadySignal() As System.Threading.WaitHandle
    ''' <summary>
    ''' DateTime.MinValue means no expiration. While an earlier-than-Now value stays set and no
    ''' message is ready, a StateTimeoutException is sent on every pass. The earliest value over
    ''' all sources sets the thread's alarm.
    ''' </summary>
    Property WaitExpiration() As DateTime

    ReadOnly Property MessageReady() As Boolean
    ReadOnly Property Flags() As MessageSourceFlags

End Interface


''' <summary>
''' Tracks and calls a state machine.
''' </summary>
Public Interface IStateMachine
    ''' <summary>
    ''' Once this is Nothing, or the machine is in end state, the thread removes the machine on
    ''' its next pass. One-shot sources are cut from this array in place, so the remaining
    ''' sources keep their order.
    ''' </summary>
    Property ActiveMessageSources() As IMessageSource()
    ReadOnly Property InEndState() As Boolean
    Sub SendMessage(ByVal msg As Object, ByVal source As IMessageSource)
    Sub SendException(ByVal ex As Exception)
End Interface


''' <summary>
''' Parses the characters delivered by the ParsingStreamReader and queues the
''' messages found.
''' </summary>
Public Interface IMessageParser

    ''' <summary>
    ''' ByRef lets the parser hand back a different character buffer to the caller.
    ''' </summary>
    Sub Parse(ByVal que As Queue, ByRef Chars() As Char)

End Interface

#End Region


#Region " Public Structures, Enums and Delegates "

''' <summary>
''' Optional state transition event delegate.
''' </summary>
''' <param name="EnteringState">The name of the state that is being entered.</param>
''' <remarks></remarks>
Public Delegate Sub StateTransition(ByVal EnteringState As String)

''' <summary>
''' Optional state matching event delegate.
''' </summary>
''' <param name="Chars">The character buffer.</param>
''' <param name="StartLoc">The start location into the buffer.</param>
''' <param name="NextStart">Return here the next start location.</param>
''' <returns>
''' Return -1 indicating no match was found.
''' Return > -1 to indicate a start within the character buffer with a Length of 0.
''' Return >0 to indicate a match inside the character buffer with a Length >0 </returns>
''' <remarks></remarks>
Public Delegate Function ParseNextFunction( _
    ByVal Chars() As Char, _
    ByVal StartLoc As Integer, _
    ByRef NextStart As Integer _
    ) As Integer

''' <summary>
''' Describes the types of message soucres provided to the state machine.
''' </summary>
<Flags()> Public Enum MessageSourceFlags
    ''' <summary>
    ''' Bit values; combine with Or. AutoDispose is only looked at when OneShot is also set.
    ''' </summary>
    None = &H0
    ''' <summary>
    ''' The source is taken out of the machine's list as soon as its message is ready, before
    ''' the message is delivered.
    ''' </summary>
    OneShot = &H1
    ''' <summary>
    ''' The source is cast to IDisposable and disposed. Any exception, including a failed cast,
    ''' is ignored.
    ''' </summary>
    AutoDispose = &H2
End Enum

''' <summary>
''' Describes the behaviour of the state machine.
''' </summary>
<Flags()> Public Enum StateMachineFlags
    ''' <summary>
    ''' No behaviour is set. The state machine will use the default after abort handling.
    ''' See <see cref="beldaVan.StateCoder.StateMachine.SetDefaultAfterAbortHandling">SetDefaultAfterAbortHandling</see> for 
    ''' more information about the default. 
    ''' </summary>
    None = &H0
    ''' <summary>
    ''' Creates the state machine in a new thread. If the thread is already in use, a new thread will not be created.
    ''' </summary>
    CreateInNewThread = &H1
    ''' <summary>
    ''' Specifies that the state machine should need to move to the endstate when an <see cref="beldaVan.StateCoder.StateAbortException">StateAbortException</see> 
    ''' is received
    ''' </summary>
    ForceEndStateOnAbort = &H2
    ''' <summary>
    ''' Specifies wether the state machine should need to raise the EndStateEntered event 
    ''' after the WaitHandles are signalled, but before the messages are retrieved from the sources.
    ''' </summary>
    RaiseEndStateEventAfterSignal = &H4

End Enum

''' <summary>
''' Indicates a type of parsing to be used with the ParsingStreamReaderFlags
''' </summary>
Public Enum ParsingType As Integer
    ''' <summary>
    ''' Indicates a line break will indicate the start or end of a message.
    ''' </summary>
    LineBreak = 1
    ''' <summary>
    ''' Indicates a regular expression (actually only a wildcard definition is used) is
    ''' used to indicate a start and/or end of message.
    ''' </summary>
    RegularExpression = 98
    ''' <summary>
    ''' Indicates that a custom parser is used to read from the stream.
    ''' </summary>
    Custom = 99
End Enum

''' <summary>
''' Defines behavior of reading binary streams.
''' </summary>
<Flags()> Public Enum ParsingStreamReaderFlags
    ''' <summary>
    ''' Does not implement any behaviour specifics.
    ''' </summary>
    None = &H0

    ''' <summary>
    ''' Implies a parsing boundary marker is expected right from the start of the stream.
    ''' </summary>
    RequireExplicitStart = &H1

    ''' <summary>
    ''' Implies that the contents of the pre- and/or post-parsing boundary are queued 
    ''' as well. If not specified the part of the stream between the 
    ''' pre- and post-parsing boundary will be queued only. 
    ''' Enabling this option implies that the post-parsing boundary must be specified
    ''' during parsing.
    ''' </summary>
    QueueFinalChars = &H2

    ''' <summary>
    ''' Indicates that single characters need to be read from the stream instead of a
    ''' buffer. Normally the buffer size is specified, you don't have to
    ''' directly specify this option. If you want to read one-by-one a character
    ''' specify a buffer size of 0. In this case this flag will be implied.
    ''' </summary>
    ReadSingleChars = &H4

End Enum

#End Region
