Imports System.ComponentModel
Imports System.Threading

Public NotInheritable Class ProcessMessageSource
    Inherits GenericMessageSourceBase

    'Wraps a system process and signals the state machine when the process has exited

    Private m_process As Process
    Private m_processtostring As String
    Private m_processterminated As Boolean
    Private m_messageretrieved As Boolean

    ''' <summary>If we hook the Process.Exited event</summary>
    Private m_hooked As Boolean

    ''' <summary>This constructor attaches the ProceesMessageSource to a currently
    ''' running system process.  This constructor accepts a processid</summary>
    ''' <param name="processid">The system process ID of a running
    '''  process</param>
    ''' <remarks>If you need to create a process use the
    ''' ProcessMessageSource(ByVal processfilename As String,
    ''' ByVal processcmdline As String) constructor</remarks>
    Public Sub New(ByVal processid As Int32)
        ' Flags are set first so they hold even when the constructor returns early below.
        MyBase.SourceFlags = MessageSourceFlags.OneShot Or MessageSourceFlags.AutoDispose
        Try
            ' An id with no running process raises ArgumentException, which is mapped to
            ' StateException.
            Me.m_process = Process.GetProcessById(processid)
        Catch ia As ArgumentException
            Throw New StateException("InvalidProcessId")
        End Try

        ' If the process has already exited, no handler is hooked and m_processtostring stays
        ' Nothing. No event exists yet, so MessageReadySignal later sees MessageReady True.
        If Me.m_process.HasExited Then
            'Bad luck, message is ready immediately!
            Me.m_processterminated = True
            SetExistingWaitHandle(True)
            Return
        End If
        'Set up a system to detect when the process exits
        Me.m_hooked = False
        Me.m_processterminated = False
        Me.m_messageretrieved = False

        ' Exited is raised only with EnableRaisingEvents True. The handler may then run on another
        ' thread.
        Me.m_process.EnableRaisingEvents = True
        AddHandler m_process.Exited, AddressOf Me.MyProcessExitHandler
        Me.m_hooked = True
        Try
            ' The description is captured now because it cannot be read once the process has
            ' exited.
            Me.m_processtostring = Me.m_process.ToString
        Catch i As InvalidOperationException
            ' The failure is accepted only when the process has exited, whether or not the exit
            ' handler has run yet; otherwise it is rethrown.
            If Me.m_processterminated OrElse Me.m_process.HasExited Then
                'process has exited in between tests
                Me.m_processtostring = ""
            Else
                Throw i
            End If
        End Try

    End Sub

    ''' <summary>This constructor spawns a process whose file is processfilename,
    ''' has command line as specified bj processcmdline and it waits
    ''' for teh process to exit.  At the point the state machine is informed of message Ready</summary>
    ''' <param name="processfilename">Name of the process executable</param>
    ''' <param name="processcmdline">Command line for the process</param>
    ''' <remarks>The constructor will throw exeption if the information provided
    ''' for the new process is not valid and will not even try to create the process
    ''' If you need to attach to an existing process, see other constructor
    ''' Use the process constructor to activate other programs to perform
    ''' asynchronous tasks. A neat way of writing this type of code is:
    ''' statename2-statenameN and messages will be:
    ''' MPROCEEDX(inputquartets() ) 'start processes and send their handles
    ''' MNEXTSERVICE(ByVal returnedproce,ms as process)
    ''' </remarks>
    Public Sub New(ByVal processfilename As String, ByVal processcmdline As String)
        MyBase.SourceFlags = MessageSourceFlags.OneShot Or MessageSourceFlags.AutoDispose
        Me.m_hooked = False
        Me.m_processterminated = False
        Me.m_messageretrieved = False
        ' Process.Start exceptions propagate unchanged to the caller.
        Me.m_process = Process.Start(processfilename, processcmdline)

        If Me.m_process.HasExited Then
            'Bad luck, message is ready immediately!
            Me.m_processterminated = True
            SetExistingWaitHandle(True)
            Return
        End If
        'Set up a system to detect when the process exits
        Me.m_process.EnableRaisingEvents = True
        AddHandler m_process.Exited, AddressOf Me.MyProcessExitHandler
        Me.m_hooked = True
        Try
            Me.m_processtostring = Me.m_process.ToString
        Catch i As InvalidOperationException
            If Me.m_processterminated OrElse Me.m_process.HasExited Then
                'process has exited in between tests
                Me.m_processtostring = ""
            Else
                Throw i
            End If
        End Try

    End Sub

    ''' <summary>This constructor works exactly like the other constructor
    ''' with two string parameteres, but by omitting the second string the
    ''' command line (string  2 of the other constructor) is assumed to be empty
    ''' </summary>
    Public Sub New(ByVal processfilename As String)
        ' An empty command line is used.
        Me.New(processfilename, "")
    End Sub

    Private Sub MyProcessExitHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.m_processterminated = True
        ' The handler unhooks itself and clears m_hooked, so Dispose does not remove it again.
        RemoveHandler m_process.Exited, AddressOf Me.MyProcessExitHandler
        Me.m_hooked = False
        SetExistingWaitHandle(True)

    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        ' Once the exit handler has run, m_hooked is False, and the Process object is neither
        ' unhooked nor disposed here.
        If Me.m_hooked Then
            'watch out for partial finalizations
            RemoveHandler m_process.Exited, AddressOf Me.MyProcessExitHandler
            Me.m_process.Dispose()
            Me.m_process = Nothing
            Me.m_hooked = False
        End If
    End Sub

    Public Overrides ReadOnly Property MessageReady() As Boolean
        Get
            ' After one retrieval MessageReady stays False, so the process is delivered only once.
            If Me.m_messageretrieved Then Return False
            Return Me.m_processterminated
        End Get
    End Property


    ''' <summary>Returns the Object the process if the process
    '''  has exited. If "MessageReady" property returns False the result is unexpected.
    '''  If the state machine calls this method a second time after a first
    ''' time that returns True, the result is undefined.</summary>
    Public Overrides Function RetrieveMessage() As Object
        Me.m_messageretrieved = True
        ' Returns the Process object itself, so the receiver can read its exit details.
        Return m_process
    End Function

    Public Overrides Function ToString() As String
        ' Nothing when the process had already exited at construction, and empty when it exited
        ' during setup.
        Return Me.m_processtostring
    End Function


End Class
