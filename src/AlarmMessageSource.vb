Imports System.Threading

Public NotInheritable Class AlarmMessageSource
    Inherits GenericMessageSourceBase

    Private m_Timer As Timer
    Private m_TimerElapsed As Boolean

    ''' <summary>Creates a message source that signals every time an interval elapses.</summary>
    ''' <param name="AlarmTimer">Time span that specifies amount of time after which
    ''' the first event will be fired. The time span can have value of up to 10000*Int32.Max</param>
    ''' <param name="IntervalTimer">Time span that specified the interval between recurring events.
    ''' The value must be lower that 10000*Int32.Max. If more than one event is
    ''' expected at a frequency of less than once every 10000*Int32.Max seconds, it
    ''' is acceptable to restart the timer in the event handler.
    ''' If IntervalTimer value is set to Zero, this object will get a signal only when
    ''' AlarmTimer value has elapsed. The object will stop to generate events</param>
    ''' <remarks>This class generates signals when the alarm time counts down to zero.
    '''  If IntervalTimer is set to anything different that 0 the alarm is automatically
    '''  called once every interval time, if IntervalTimer is set to 0, then no
    '''  more events are generated and this class does no longer generate signals.
    '''  While using this class avoid at all costs to try to speed up the timer
    '''  to be used as a poller by specifyng a low value to the IntervalTimer.
    '''  Polling is against the basic principle of state machines: transactions not clock cycles. Doing so, besides 
    '''  going against the grain of State Machine philosofy, it will result in performance
    '''  penalty because the state machine might have to handle objects faster than it can digest.</remarks>
    Public Sub New(ByVal AlarmTimer As TimeSpan, ByVal IntervalTimer As TimeSpan)
        ' The timer starts at construction. With a zero IntervalTimer the callback runs once. In
        ' the flags overload, SourceFlags is assigned after the timer is already running.
        Me.m_Timer = New Timer(AddressOf Me.Callback, Me, AlarmTimer, IntervalTimer)
    End Sub

    ''' <summary>Overload to the New method that allows setting the value for the flags available in IMessageSource</summary>
    Public Sub New(ByVal AlarmTimer As TimeSpan, ByVal IntervalTimer As TimeSpan, ByVal flags As MessageSourceFlags)
        Me.New(AlarmTimer, IntervalTimer)
        Me.SourceFlags = flags
    End Sub

    ''' <summary>Use this method to change the value of the time interval and the time when the
    '''  messagesource signals. The original time AlarmTimer... versus the time you start
    '''  It passes directly to an instance of System.Threading.Timer that is used
    '''  inside this class</summary>
    Public Sub Change(ByVal AlarmTimer As TimeSpan, ByVal IntervalTimer As TimeSpan)
        ' The same TimeSpan rules apply as in the constructor. A due time of Timeout.Infinite
        ' stops further callbacks.
        Me.m_Timer.Change(AlarmTimer, IntervalTimer)
    End Sub

    ''' <summary>Invokes the Dispose method of the underlying instance of System.Threading.Timer</summary>
    Public Overrides Sub Dispose()
        ' The timer is set to Nothing, so a second Dispose skips it.
        MyBase.Dispose()
        If Not Me.m_Timer Is Nothing Then
            Me.m_Timer.Dispose()
            Me.m_Timer = Nothing
        End If
    End Sub

    Private Sub Callback(ByVal State As Object)
        ' The flag is set before the event, so a waiter woken by the event sees MessageReady True.
        ' The lock keeps an elapse from falling between RetrieveMessage's read and reset.
        SyncLock Me
            Me.m_TimerElapsed = True
            SetExistingWaitHandle(True)
        End SyncLock
    End Sub

    ''' <summary>Returns a boolean if the time is elapsed and depletes the internal state of this class to signal the
    '''  machine that the time has elapsed.
    '''  If "Get Message" property returns False the result is unexpected.
    '''  If the state machine calls this method a second time after a first
    '''  time that returns True, the result is unexpected
    '''  The behaviour is individually defined in each case</summary>
    Public Overrides Function RetrieveMessage() As Object
        ' Several elapses before retrieval collapse into one message, because the flag is a
        ' Boolean, not a count.
        Dim elapsed As Boolean
        SyncLock Me
            elapsed = Me.m_TimerElapsed
            Me.m_TimerElapsed = False
            ' Resetting the event keeps the machine from waking again until the next Callback.
            Me.SetExistingWaitHandle(False)
        End SyncLock
        ' Boxed Boolean; False if nothing had elapsed since the last retrieval.
        Return elapsed
    End Function

    ''' <summary>Get returns True only if the source has an object
    '''  ready. See MessageReady property</summary>
    Public Overrides ReadOnly Property MessageReady() As Boolean
        Get
            Return Me.m_TimerElapsed
        End Get
    End Property
End Class
