Imports System.IO
Imports System.Threading
Imports System.Text

''' <summary>This class parses a base stream using a designated ParserClass.
''' a Parser class could be one that parses line terminated by carriage returns or line
''' feeds or a regular expression for instance.  Any parrsing class must be
''' applied to this object for this object to work properly. When the base stream is closed or exhausted
''' and a terminating character have been stored internally the state machine is marked "Ready" and the
''' state machine is informed of the receipt of the message.</summary>
''' <remarks>This asynchronous class is especially useful for network connections, and it
''' is designed to be used when a blindside async operation takes place. For that reason it is 
''' not usable when the message should be received only after a particluar sequence of actions
''' are taken from the state machine</remarks>
Public NotInheritable Class ParsingStreamReader
    Inherits GenericMessageSourceBase

    'This class runs as an ASync  messagesource returning individual strings
    Private m_ParsedQueue As New Queue
    ''' <summary>
    ''' Set to Nothing by StopRead. RetrieveMessage treats Nothing as end of stream.
    ''' </summary>
    Private m_BaseStream As Stream
    ''' <summary>Stores the highest number of strings that can be parsed before the class 
    '''  would refuse to accept more messages in input</summary>
    Private m_InternalQueueSize As Integer = 128
    ''' <summary>Bufferlength is the maximum length of the array to be used
    '''  to internally store the byte before the decoder does its job.</summary>
    Private Const BUFFERLENGTH As Integer = 1024
    ''' <summary>The current read buffer as an array of byte,
    ''' passed by reference to BaseStream.BeginRead function
    ''' At the end of the function execution it will</summary>
    ''' <remarks>The extra "1" is added to read one more character
    '''  every time. The machine reads at lest m_Buffer characters, but
    '''  it might look up to one character more to find a string terminator.
    '''  Reading the one extra character allows to read the extra characters only
    '''  and truly only at the end of a sequence of characters</remarks>
    Private m_CurrentBuffer(BUFFERLENGTH) As Byte
    ''' <summary>The stream encoding used to go from the bytes to the string</summary>
    Private m_Encoding As Encoding
    ''' <summary>After the bytes have been decoded in an array of char, they are stored here
    ''' If no character can be associated to an array the data is kept here to be pre-pended to the
    ''' string incoming after into m_ParsedChars.</summary>
    Private m_StoredChars() As Char
    ''' <summary>Object passed as a the instance of the parser class that will parse the arrays of Chars
    ''' into strings and put them into the main queue</summary>
    Private m_Parser As IMessageParser
    ''' <summary>Flags determine how this object works</summary>
    Private m_flags As ParsingStreamReaderFlags
    ''' <summary>If there is no space in the queue set this to true to start
    ''' reading from the stream when some space is available. This variable is
    ''' used to buffer a bit better but it's not strictly required</summary>
    Private m_StartReadWhenSpaceIsAvailable As Boolean
    ''' <summary>This variable keeps a trace of where the next reading operation has to begin
    ''' its operations.</summary>
    Private m_NextReadLocation As Integer
    ''' <summary>
    ''' Exists only with ReadSingleChars. It processes a partly filled buffer 200 ms after the last
    ''' single-byte read was started.
    ''' </summary>
    Private m_InternalPollTimer As Timer
    ''' <summary>
    ''' Target of each one-byte read. The byte is then copied into m_CurrentBuffer at
    ''' m_NextReadLocation.
    ''' </summary>
    Private m_SingleCharBuf() As Byte = New Byte() {0}
    ''' <summary>
    ''' Kept from one buffer to the next, so a character whose bytes are split across two reads
    ''' is decoded whole.
    ''' </summary>
    Private m_Decoder As Decoder
    ''' <summary>Instantiates a new ParsingStreamReader object
    '''  by associating it with a base stream.  It is also necessary to specify 
    ''' the parser function, that is the function that put out strings into the internal queue</summary>
    ''' <param name="BaseStream">Stream used by the ParsingStreamReader to
    '''  parse the files</param>
    ''' <param name="Parser">Parser method assigned to parse the incoming bytes in string sequence.  
    ''' Use the ParsingClass class delegates and linerbreak,vbvrlf,regex</param>
    Public Sub New(ByVal BaseStream As Stream, ByVal Parser As IMessageParser)
        ' Reads with UTF-8 and no flags.
        Me.new(BaseStream, New UTF8Encoding, Parser, ParsingStreamReaderFlags.None)
    End Sub

    Public Sub New(ByVal BaseStream As Stream, ByVal Parser As IMessageParser, ByVal flags As ParsingStreamReaderFlags)
        Me.new(BaseStream, New UTF8Encoding, Parser, flags)
    End Sub


    Public Sub New(ByVal BaseStream As Stream, ByVal UseEncoder As Encoding, ByVal Parser As IMessageParser)
        Me.new(BaseStream, UseEncoder, Parser, ParsingStreamReaderFlags.None)
    End Sub

    Public Sub New(ByVal BaseStream As Stream, ByVal UseEncoder As Encoding, ByVal Parser As IMessageParser, ByVal flags As ParsingStreamReaderFlags)
        ' Both arguments are checked. A Nothing encoding falls back to UTF-8 below.
        If BaseStream Is Nothing Or Parser Is Nothing Then
            Throw New  _
                StateException("IllegalParameterValue")
        End If
        Me.m_BaseStream = BaseStream
        If UseEncoder Is Nothing Then UseEncoder = New UTF8Encoding
        Me.m_Encoding = UseEncoder
        Me.m_Decoder = UseEncoder.GetDecoder()
        Me.m_Parser = Parser
        Me.m_flags = flags

        If (Me.m_flags And ParsingStreamReaderFlags.ReadSingleChars) <> 0 Then
            'we need a timer to force reading when not enough is read at the end of times
            Me.m_InternalPollTimer = New Timer(AddressOf Me.TimerCallbackFunction, Nothing, Timeout.Infinite, Timeout.Infinite)
        End If

        If (Me.m_flags And ParsingStreamReaderFlags.RequireExplicitStart) = 0 Then
            ' Reading starts inside the constructor, so data can be queued before any caller reads
            ' MessageReadySignal. MessageReady still reports it.
            InternalStartRead()
        End If
    End Sub

    'internally processes any and all buffers that are read from the 'stream'
    Private Sub ProcessIncomingBuffer(ByVal validbytes As Integer)
        Dim charcount As Integer
        Dim ncalculated() As Char
        Dim storedcharlength As Integer

        ' Zero bytes means end of stream, or a stop through StopRead.
        If validbytes = 0 Then
            'optionally, if necessary, we should queu the data left in the array
            If Not Me.m_StoredChars Is Nothing And (m_flags And ParsingStreamReaderFlags.QueueFinalChars) <> 0 Then
                ' Leftover chars without a terminator are queued only with QueueFinalChars;
                ' otherwise they are dropped.
                Me.m_ParsedQueue.Enqueue(New String(Me.m_StoredChars))
            End If
            ' A Nothing entry marks the end of the stream for the receiver.
            Me.m_ParsedQueue.Enqueue(Nothing)
        Else
            'Find out how many chars are necessary to calculate the string
            charcount = Me.m_Decoder.GetCharCount(Me.m_CurrentBuffer, 0, validbytes)
            If Me.m_StoredChars Is Nothing Then
                'no partial string was available after the last pass, so transform
                ReDim ncalculated(charcount - 1)
                ' No partial data was left after the last pass, so decoding starts at offset 0.
                storedcharlength = 0
            Else
                'there is a partial string that needs to be 
                ' merged with the incoming string  (after the last byte decoding)
                storedcharlength = Me.m_StoredChars.Length
                ' For 3 stored chars and 5 decoded chars the array holds 8 chars: the stored ones
                ' at 0 to 2, the new ones from 3.
                ReDim ncalculated(charcount + storedcharlength - 1)
                Me.m_StoredChars.CopyTo(ncalculated, 0)
                Me.m_StoredChars = Nothing
            End If
            'put the new array at the right location
            Me.m_Decoder.GetChars(Me.m_CurrentBuffer, 0, validbytes, ncalculated, storedcharlength)

            'clean up the remaining "trash" and put into 
            'queue the pending data
            Me.m_Parser.Parse(Me.m_ParsedQueue, ncalculated)
            ' Parse replaced ncalculated with its unparsed tail, or Nothing.
            If Not ncalculated Is Nothing Then
                If ncalculated.Length > 0 Then
                    'there is some data that needs to be stored
                    Me.m_StoredChars = ncalculated
                End If
            End If
        End If
        'This is not a protection queue, so better set the handle even
        ' if queue is more than one.
        If Me.m_ParsedQueue.Count > 0 Then
            ' Signals whenever anything is queued, including a lone end marker.
            Me.SetExistingWaitHandle(True)
        End If
    End Sub


    Private Sub TimerCallbackFunction(ByVal state As Object)
        ' All reader state is guarded by the m_ParsedQueue monitor, which the read callback, this
        ' timer and RetrieveMessage share.
        SyncLock m_ParsedQueue
            ' The bytes collected one by one so far are processed as a single buffer. For example,
            ' 5 collected bytes are handled as a 5-byte read. The pending one-byte read is left
            ' running.
            If Me.m_NextReadLocation > 0 Then
                Me.ProcessIncomingBuffer(Me.m_NextReadLocation)
                Me.m_NextReadLocation = 0
            End If
        End SyncLock

    End Sub

    Private Sub AsyncReadCallbackFunction(ByVal ar As IAsyncResult)
        'This is the callback function used by the BeginRead function
        'it is the point at which the all bytes are read enough to 
        'read strings
        Dim bytesread As Integer
        SyncLock m_ParsedQueue
            Try

                ' EndRead returning 0 means end of stream.
                bytesread = m_BaseStream.EndRead(ar)
                'if the max value have been read or just one byte
                'depending on the class settings read up to one more char but read ONLY
                'if there is any. This is useful when a special seq is required in 
                'network connections
                If bytesread = 1 And (Me.m_flags And ParsingStreamReaderFlags.ReadSingleChars) <> 0 Then
                    ' In single-char mode each byte is collected, and nothing is parsed until the
                    ' buffer fills or the timer fires.
                    Me.m_CurrentBuffer(Me.m_NextReadLocation) = Me.m_SingleCharBuf(0)
                    Me.m_NextReadLocation += 1
                    ' After BUFFERLENGTH bytes the collected data is processed as one full read.
                    ' Otherwise another one-byte read is started.
                    If Me.m_NextReadLocation = BUFFERLENGTH Then
                        bytesread = Me.m_NextReadLocation
                        Me.m_NextReadLocation = 0
                    Else
                        InternalStartRead()
                        Return
                    End If
                End If
                If bytesread > 0 Then
                    'we have a new chunk of bytes, process it
                    Me.ProcessIncomingBuffer(bytesread)
                    ' Reading pauses once the queue reaches m_InternalQueueSize (128 by default).
                    ' RetrieveMessage restarts it after the queue drains below that.
                    If Me.m_ParsedQueue.Count < Me.m_InternalQueueSize Then
                        'starts immediately and we are good to go
                        InternalStartRead()
                    Else
                        'start when there is room
                        Me.m_StartReadWhenSpaceIsAvailable = True
                    End If
                Else
                    ' The bytes collected one by one are processed before the end is handled.
                    Me.TimerCallbackFunction(Nothing)
                    'this is the code for this reading, if it was called
                    'is because the expectations are all fulfilled
                    If (Me.m_flags And ParsingStreamReaderFlags.RequireExplicitStart) = 0 Then
                        ' With RequireExplicitStart the base stream is kept and no end marker is
                        ' queued here.
                        Me.StopRead()
                    End If

                End If
            Catch ex As System.Exception
                ' Any failure in EndRead or in parsing ends reading and queues the end marker.
                StopRead()

            End Try
        End SyncLock

    End Sub

    ''' <summary>Stops the parsing process by setting the base stream to nothing
    '''  After this method is called the class can not be reused.
    '''  Calling this function will also place the object in "ready" state
    '''  If the baseStream is closed externally, call this function to properly exit.
    ''' </summary>
    ''' <remarks>Use StopRead() when the state machine has been asynchronously killed
    '''  externally for reasons not visible by this class.</remarks>
    Public Sub StopRead()
        ' Under the lock that the read callback and the timer hold. A reader already stopped
        ' queues nothing more.
        SyncLock m_ParsedQueue
            If Me.m_BaseStream Is Nothing Then Return
            'Make ProcessIncomingBuffer process whatever queued and update the
            'Queue shutdown flag
            Me.ProcessIncomingBuffer(0)
            ' A Nothing base stream stops restarts in RetrieveMessage and makes it append an end
            ' marker after the last data.
            Me.m_BaseStream = Nothing
        End SyncLock
    End Sub
    ''' <summary>starts the read operation after the object has been initialized.  
    '''  Attach al handelers, etc before calling this function with the
    '''  AddHandler and AddressOf keywords.</summary>
    Private Sub InternalStartRead()
        Try
            If (Me.m_flags And ParsingStreamReaderFlags.ReadSingleChars) <> 0 Then
                m_BaseStream.BeginRead(Me.m_SingleCharBuf, 0, 1, AddressOf Me.AsyncReadCallbackFunction, Nothing)
                ' The flush timer is re-armed for 200 ms on every single-byte read, so it fires
                ' only after input goes quiet.
                m_InternalPollTimer.Change(200, Timeout.Infinite)
            Else
                ' Reads at most BUFFERLENGTH bytes, even though the array has one more slot.
                m_BaseStream.BeginRead(Me.m_CurrentBuffer, 0, BUFFERLENGTH, AddressOf Me.AsyncReadCallbackFunction, Nothing)
            End If

        Catch ex As Exception
            ' If BeginRead throws, the end marker is queued, unless StopRead has already cleared
            ' the stream and queued it.
            StopRead()
        End Try

    End Sub

    'Allows starting of a read operation on Readonly streams when 
    'required
    Public Sub StartRead()
        ' Allowed only with RequireExplicitStart, because otherwise the constructor has already
        ' started reading.
        If (Me.m_flags And ParsingStreamReaderFlags.RequireExplicitStart) = 0 Then
            Throw New StateException("CantCallStartRead")
        End If
        InternalStartRead()

    End Sub


    Public Property MaxInternalQueueSize() As Integer
        Get
            Return Me.m_InternalQueueSize
        End Get
        Set(ByVal value As Integer)
            ' The minimum is 32. A value below the current count only pauses reading until the
            ' queue drains.
            If value < 32 Then Throw New StateException("IllegalParameterValue")
            Me.m_InternalQueueSize = value
        End Set
    End Property

    ''Return true when the Message function has actually some data to present
    Public Overrides ReadOnly Property MessageReady() As Boolean
        Get
            ' This counts the end marker too, so MessageReady stays True until that Nothing has
            ' been retrieved.
            Return Me.m_ParsedQueue.Count > 0
        End Get
    End Property


    ''Returns an object. Creator and user must make sure that the sequence
    ' of call is not Get mess, get mess when in reality only one message is ready

    Public Overrides Function RetrieveMessage() As Object

        'Only one thread can access the queue at any one time.
        'So, wait for exclusive access to the Queue.
        Monitor.Enter(Me.m_ParsedQueue)
        Try
            ' On an empty queue the function ends without a Return and yields Nothing.
            If m_ParsedQueue.Count > 0 Then
                ' Resumes a read that was paused when the queue was full.
                If Me.m_ParsedQueue.Count < m_InternalQueueSize AndAlso
                Me.m_BaseStream IsNot Nothing AndAlso Me.m_StartReadWhenSpaceIsAvailable Then
                    'space is available, start reading and pumping
                    'data out of the buffer
                    Me.m_StartReadWhenSpaceIsAvailable = False
                    InternalStartRead()
                End If
                ' The last entry is about to be removed, so the event is reset unless more must
                ' follow.
                If Me.m_ParsedQueue.Count = 1 Then
                    ' After StopRead, if the last entry is data, an end marker is appended so the
                    ' receiver still gets Nothing and the event stays signaled.
                    If Me.m_BaseStream Is Nothing AndAlso Me.m_ParsedQueue.Peek IsNot Nothing Then
                        'no-more data, insert a end sequence at the queueu end
                        Me.m_ParsedQueue.Enqueue(Nothing)
                    Else
                        'Reset the waithandle
                        Me.SetExistingWaitHandle(False)
                    End If
                End If
                ' Nothing here is either the end marker or the value of a null entry.
                Return Me.m_ParsedQueue.Dequeue
            End If
        Finally
            'in any case, exit the lock forcefully
            Monitor.Exit(Me.m_ParsedQueue)
        End Try

    End Function

End Class
