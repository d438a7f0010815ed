Imports System.Text
Imports System.Diagnostics
Imports System.Collections
Imports System.Threading
Imports System.Security
Imports System.Security.Permissions

''' <summary>
''' This class contains the static methods and objects required to manage a set of state
''' machines for any state machine implementation that uses the default StateMachine Driver.
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class StateManager

  ' static list of all state machine drivers for state oriented applications, this object
  ' is thread safe by using the synchronized innards internally.
  Private Shared ThreadPool As ArrayList = ArrayList.Synchronized(New ArrayList)
  ''' <summary>
  ''' Machines created with CreateInNewThread get a ThreadInfo of their own in this list.
  ''' FindThreadToUse never scans it, and MaxThreadPoolSize does not limit it.
  ''' </summary>
  Private Shared ExclusiveThreadPool As ArrayList = ArrayList.Synchronized(New ArrayList)

  ' configuration of state machine driver
  Private Shared m_MaxThreads As Integer = 4
  ''' <summary>
  ''' With the defaults of 4 threads and 8 machines per thread, about 32 machines fit before the
  ''' pool stops growing.
  ''' </summary>
  Private Shared m_MachinesPerThreadThreshold As Integer = 8

  ''' <summary>
  ''' Built at type initialization. It records whether the process is the ASP.NET worker before
  ''' any thread is created.
  ''' </summary>
  Private Shared m_FinalizerClass As New StateFinalizer

  ''' <summary>
  ''' The maximum number of threads used by the state manager is controlled
  ''' by the MaxThreadPoolSize property. However, if machines freqently block
  ''' on one or more objects, then more technically threads can be used to
  ''' process the state machines. The default value is 4 threads.
  ''' </summary>
  Public Shared Property MaxThreadPoolSize() As Integer
    Get
      Return m_MaxThreads
    End Get
    Set(ByVal Value As Integer)
      ' The accepted range is 1 to 200 inclusive.
      If Value < 1 Or Value > 200 Then
        Throw New ArgumentOutOfRangeException("Value", Value, StateException.GetResourceString("IllegalParameterValue"))
      End If
      m_MaxThreads = Value
    End Set
  End Property

  ''' <summary>
  ''' Ideally, many use cases can run in one thread until it becomes necessary to
  ''' add another thread for work or multiple threads are still required but
  ''' they don't need to be activated yet. Each additional thread can
  ''' handle at most this number of machines. If exceeded, new machines
  ''' go in a new thread once this limit is exceeded. This property returns
  ''' or sets the MachinesPerThreadThreshold value.
  ''' </summary>
  Public Shared Property MachinesPerThreadThreshold() As Integer
    Get
      Return m_MachinesPerThreadThreshold
    End Get
    Set(ByVal Value As Integer)
      ' Only a lower bound is enforced.
      If Value < 1 Then
        Throw New ArgumentOutOfRangeException("Value", Value, StateException.GetResourceString("IllegalParameterValue"))
      End If
      m_MachinesPerThreadThreshold = Value
    End Set
  End Property


  ' ***methods that control the operational aspects of the state machine pool ***
  Public Shared SyncRoot As New StringBuilder("Main synchronization root")
  Friend Shared m_TraceSwitch As New TraceSwitch("StateManagerSwitch", "StateCoder internal state manager")

  ''' <summary>
  ''' Returns the shared-pool ThreadInfo with the lowest ThreadUsage, or Nothing to tell the
  ''' caller to create a new thread.
  ''' </summary>
  Private Shared Function FindThreadToUse() As ThreadInfo

    ' make this non-synch - might not get a useful number but will get the best gues, prefer
    ' to block that have critical sections locked
    Dim usage As Integer
    Dim lowestusage As Integer = Integer.MaxValue

    Dim candidate As ThreadInfo
    Dim localcount As Integer

    ' atomic action
    SyncLock ThreadPool.SyncRoot

      For Each candidate In ThreadPool

        ' only count the number of machines using a thread that are defined as being
        ' in a greater thread - been approximating here as small, so need to correct
        ' and also handle part of useful object in expensive call
        usage = candidate.ThreadUsage
        ' A usage of Integer.MaxValue is left out of the live-thread count, and such a thread is
        ' never chosen because the comparison below is strictly less than the starting value.
        If usage < Integer.MaxValue Then
          localcount += 1
        End If

        ' track best option during search
        If usage < lowestusage Then
          ' Strict less-than keeps the first of several equally loaded threads.
          FindThreadToUse = candidate
          lowestusage = usage
        End If

      Next

    End SyncLock

    ' look for an abandoned thread
    If localcount > m_MaxThreads Then

      ' couldn't find an appropriate thread, need to find one that is safe to kill, get rid of it
      ' and recover the state machines it was running

      ' get rid of thread and recover machines
      FindThreadToUse.KillTheThread(True)

      ' recall this routine after the search
      Return FindThreadToUse()

    End If

    ' return best thread is one was found
    If usage = 0 Then
      ' usage here is the value of the last thread scanned. With an empty pool it is 0 and the
      ' result is Nothing, so the caller creates the first thread.
      Return FindThreadToUse
    End If

    ' need more threads if exceeded the limit
    If localcount < m_MaxThreads AndAlso lowestusage > m_MachinesPerThreadThreshold Then

      ' flag that no appropriate thread could be found otherwise
      ' A new thread is requested only while fewer than MaxThreadPoolSize threads are live and
      ' even the least loaded thread exceeds the threshold. Example with the defaults: 3 threads
      ' whose best holds 9 machines gives Nothing; if the best holds 8, the machine joins that
      ' thread.
      Return Nothing

    End If

    ' return best thread if one was found
    Return FindThreadToUse

  End Function

  ''' <summary>
  ''' Registers a new state machine for processing
  ''' </summary>
  ''' <param name="machine"></param>
  ''' <remarks>This method is thread safe</remarks>
  Public Shared Sub RegisterNewStateMachine(ByVal machine As StateMachine, ByVal flags As StateMachineFlags)

    If m_TraceSwitch.Level = TraceLevel.Verbose Then
      StateManager.DumpTrace()
    End If

    ' create a new thread entry if requested
    Dim ti As ThreadInfo
    ' The And result is nonzero only when CreateInNewThread is set.
    If flags And StateMachineFlags.CreateInNewThread Then

      ' One exclusive thread is created per machine flagged this way.
      ti = New ThreadInfo(True, True)
      ti.AddStateMachine(machine)

      ' atomic action
      SyncLock StateManager.ExclusiveThreadPool.SyncRoot
        StateManager.ExclusiveThreadPool.Add(ti)
      End SyncLock

    Else

      ' only process one new state machine at a time to allow other threads to use new threads
      SyncLock StateManager.SyncRoot

        ' search for possible thread to put machine in - if none found make one
        ti = StateManager.FindThreadToUse()

        ' add a new machine to a thread, assume only one such change at a time
        If Not (ti Is Nothing) Then
          ti.AddStateMachine(machine)
        End If

      End SyncLock

      ' add thread outside atomic action
      If ti Is Nothing Then
        ' The second argument passes the ASP.NET worker check recorded by StateFinalizer.
        ti = New ThreadInfo(False, m_FinalizerClass.m_ProcessIsASP)
        ' The thread is listed in the pool before the machine is added to it.
        StateManager.ThreadPool.Add(ti)
        ti.AddStateMachine(machine)
      End If

    End If

    ' optional code to dump the state to some kind of subsystem
    If m_TraceSwitch.Level = TraceLevel.Verbose Then
      StateManager.DumpTrace()
    End If

  End Sub

  Private Shared Sub KillAllThreads()

    ' atomic action
    SyncLock StateManager.ThreadPool.SyncRoot

      Dim xt As ThreadInfo
      For Each xt In StateManager.ThreadPool
        xt.KillTheThread(False)
      Next

    End SyncLock

    ' atomic action
    SyncLock StateManager.ExclusiveThreadPool.SyncRoot

      Dim xt As ThreadInfo
      For Each xt In StateManager.ExclusiveThreadPool
        xt.KillTheThread(False)
      Next

    End SyncLock

  End Sub

  Friend Shared Sub RemoveThreadFromList(ByVal ti As ThreadInfo)
    If StateManager.ThreadPool.Contains(ti) Then
      StateManager.ThreadPool.Remove(ti)
    ElseIf StateManager.ExclusiveThreadPool.Contains(ti) Then
      StateManager.ExclusiveThreadPool.Remove(ti)
    End If
  End Sub

  Friend Shared Function IsMachineRegistered(ByVal machine As StateMachine) As Boolean
    If Not (StateManager.GetTiForMachine(machine) Is Nothing) Then
      ' Otherwise the function returns its default value, False.
      Return True
    End If
  End Function

  Private Shared Function GetTiForMachine(ByVal machine As StateMachine) As ThreadInfo

    ' atomic action
    SyncLock StateManager.ThreadPool.SyncRoot

      Dim nt As ThreadInfo
      For Each nt In StateManager.ThreadPool
        If nt.ContainsMachine(machine) Then
          ' The first match in the shared pool returns at once, and Exit Function still releases
          ' the lock. The exclusive pool is searched only when the shared pool has no match.
          GetTiForMachine = nt
          Exit Function
        End If
      Next

    End SyncLock

    ' atomic action
    SyncLock StateManager.ExclusiveThreadPool.SyncRoot

      Dim nt As ThreadInfo
      For Each nt In StateManager.ExclusiveThreadPool
        If nt.ContainsMachine(machine) Then
          GetTiForMachine = nt
          Exit For
        End If
      Next

    End SyncLock

  End Function

  ''' <summary>
  ''' This method causes the state manager to find the ThreadInfo object that is running
  ''' this state mahcine and the block in abort it. Machine is removed from the list of
  ''' available machines and events are no longer sent to the machine.
  ''' </summary>
  ''' <param name="machine"></param>
  ''' <remarks></remarks>
  Public Shared Sub AbortStateMachine(ByVal machine As StateMachine)

    ' make sure that this state machine is possible stil running
    Dim ti As ThreadInfo = StateManager.GetTiForMachine(machine)
    If ti Is Nothing Then
      ' A machine not held by any thread is left untouched.
      Return
    End If

    ' remove the machine from the state machine pool
    ti.RemoveStateMachine(machine)

    ' *** do not make threadinfo aware of this process in any way - keep algorithm simple ****

  End Sub

  Private Shared Sub DumpTrace()

    Dim builder As New StringBuilder
    builder.Append("Shared threads:")
    builder.Append(ControlChars.CrLf)

    Dim ti As ThreadInfo
    ' the pools are walked under their locks, as threads are added to them outside SyncRoot
    SyncLock StateManager.ThreadPool.SyncRoot
      For Each ti In StateManager.ThreadPool
        builder.Append("  Index: " & StateManager.ThreadPool.IndexOf(ti))
        builder.Append(ControlChars.CrLf)
        builder.Append(ti.GetSnapShot())
        builder.Append(ControlChars.CrLf)
      Next
    End SyncLock

    builder.Append("Exclusive threads:")
    builder.Append(ControlChars.CrLf)

    SyncLock StateManager.ExclusiveThreadPool.SyncRoot
      For Each ti In StateManager.ExclusiveThreadPool
        builder.Append("Index: " & StateManager.ExclusiveThreadPool.IndexOf(ti))
        builder.Append(ControlChars.CrLf)
        builder.Append(ti.GetSnapShot())
        builder.Append(ControlChars.CrLf)
      Next
    End SyncLock

    Trace.WriteLine(builder.ToString(), "StateManager")

  End Sub


  ' ***private methods to controll the process ***
  Private Sub New()
  End Sub


  ' *** delete all threads when the main application exists
  Private Class StateFinalizer

    Public Sub New()
      ' ** direction creation is not possible externally, thread safe automatically ***

      ' check for ASPNet processing - bad idea to put threads into app domain if this stuff is being executed.
      Dim modname As String = System.Diagnostics.Process.GetCurrentProcess.MainModule.ModuleName
      ' Compared in lower case, so the module name matches regardless of case.
      If LCase(modname) = "aspnet_wp.exe" Then
        m_ProcessIsASP = True
      End If

    End Sub
    Public m_ProcessIsASP As Boolean

  End Class

End Class
