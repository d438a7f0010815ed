Imports System.IO
Imports System.Collections
Imports System.Resources
Imports System.Diagnostics

' These classes omit stack trace and detailed event information as the perceived return on
' tracing state machines is less than a general tracing setup.


#Region "Trace Switch Class"
''' <summary> 
''' A trace switch that controls both the amount of information sent to the logs
''' and to the amount of diagnostics that occur at runtime.
''' </summary> 
''' <remarks> 
''' The different levels of state machine tracing are represented with
''' enumerated values that represent a bit flag so the application
''' can enable or disable the various trace options separately or in
''' combination.
''' </remarks>
Public Class SCTraceSwitch
    Inherits Switch

    ''' <summary>
    ''' These are bit flags, so options combine. For example, MessageReceived Or
    ''' ExceptionReceived is &amp;H2 Or &amp;H8 = 10. All (255) covers every defined bit up to
    ''' Reset (&amp;H20).
    ''' </summary>
    <Flags()> Public Enum TraceOptions
        Off = 0
        ''' <summary>
        ''' Undefined shares the value 0 with Off, so the two cannot be told apart by value.
        ''' </summary>
        Undefined = TraceOptions.Off

        ' Entering state is the first event that accompanies a state change.
        EnterState = &H1

        ' Message received is always before a state change or message exception
        MessageReceived = &H2

        ' A state transition to the next state.
        StateTransition = &H4

        ' The state machine has reported an error
        ExceptionReceived = &H8

        ' Entering a final state in the state machine
        FinalState = &H10

        ' Reset command issued
        Reset = &H20

        ' Trace Everything
        All = 255
    End Enum

    ''' <summary> 
    ''' Creates a new SC trace switch. 
    ''' </summary>
    Public Sub New()
        ' The switch name is the key read from the switches section of the application
        ' configuration.
        MyBase.New("StateCoderSwitch", "StateCoder state machine tracing")
    End Sub

    ''' <summary> 
    ''' Gets or sets the trace level that determines 
    ''' which events are traced. 
    ''' </summary>
    Public Property Level() As TraceOptions
        Get
            ' The raw integer setting is cast without range checks, so undefined bits pass
            ' through.
            Return CType(Me.SwitchSetting, TraceOptions)
        End Get
        Set(ByVal value As TraceOptions)
            Me.SwitchSetting = CInt(value)
        End Set
    End Property


    ''' <summary> 
    ''' Gets a Boolean value indicating whether 
    ''' a trace should occur when the EnterState event occurs.
    ''' </summary>
    Public ReadOnly Property OnEnterState() As Boolean
        Get
            ' Each On property tests a single bit. For example, a level of 6 (&H2 Or &H4)
            ' enables MessageReceived and StateTransition only.
            Return ((Me.SwitchSetting And TraceOptions.EnterState) <> 0)
        End Get
    End Property


    ''' <summary> 
    ''' Gets a Boolean value indicating whether 
    ''' a trace should occur when a message is 
    ''' received by the state machine.
    ''' </summary>
    Public ReadOnly Property OnMessageReceived() As Boolean
        Get
            Return ((Me.SwitchSetting And TraceOptions.MessageReceived) <> 0)
        End Get
    End Property

    ''' <summary> 
    ''' Gets a Boolean value indicating whether 
    ''' a trace should occur when the state machine changes state.
    ''' </summary>
    Public ReadOnly Property OnStateTransition() As Boolean
        Get
            Return ((Me.SwitchSetting And TraceOptions.StateTransition) <> 0)
        End Get
    End Property

    ''' <summary> 
    ''' Gets a Boolean value indicating whether 
    ''' a trace should occur when the state machine has processed an exception
    ''' </summary>
    Public ReadOnly Property OnExceptionReceived() As Boolean
        Get
            Return ((Me.SwitchSetting And TraceOptions.ExceptionReceived) <> 0)
        End Get
    End Property

    ''' <summary> 
    ''' Gets a Boolean value indicating whether 
    ''' a trace should occur when the FinalState event occurs.
    ''' </summary>
    Public ReadOnly Property OnFinalState() As Boolean
        Get
            Return ((Me.SwitchSetting And TraceOptions.FinalState) <> 0)
        End Get
    End Property

    ''' <summary> 
    ''' Gets a Boolean value indicating whether 
    ''' a trace should occur when the state machine is reset
    ''' </summary>
    Public ReadOnly Property OnReset() As Boolean
        Get
            Return ((Me.SwitchSetting And TraceOptions.Reset) <> 0)
        End Get
    End Property

End Class
#End Region

#Region "Base event class"
''' <summary>
''' Snapshot of one trace event, taken as strings at construction so later machine changes do
''' not alter the record.
''' </summary>
Public Class StateCoderTraceEvent
    Private m_TraceType As SCTraceSwitch.TraceOptions
    Private m_MachineName As String
    Private m_MachineType As String
    Private m_Msg As String
    Private m_Source As String
    Private m_CurrentState As String
    Private m_Exception As String

    Public ReadOnly Property EventType() As String
        Get
            ' Enum.GetName returns Nothing for a value that matches no single enum member.
            Return [Enum].GetName(GetType(SCTraceSwitch.TraceOptions), m_TraceType)
        End Get
    End Property
    Public ReadOnly Property MachineName() As String
        Get
            Return m_MachineName
        End Get
    End Property
    Public ReadOnly Property MachineType() As String
        Get
            Return m_MachineType
        End Get
    End Property
    Public ReadOnly Property Message() As String
        Get
            Return m_Msg
        End Get
    End Property
    Public ReadOnly Property MessageSource() As String
        Get
            Return m_Source
        End Get
    End Property
    Public ReadOnly Property CurrentState() As String
        Get
            Return m_CurrentState
        End Get
    End Property
    Public ReadOnly Property ExceptionDescription() As String
        Get
            Return m_Exception
        End Get
    End Property

    Public Sub New(ByVal TraceType As SCTraceSwitch.TraceOptions, ByVal Machine As StateMachineBase, ByVal msg As Object, ByVal source As Object, ByVal ex As Exception)
        m_MachineName = Machine.Name
        m_MachineType = Machine.GetType().Name
        ' Requires a non-null machine with a non-null current state, since ToString is called
        ' on both.
        m_CurrentState = Machine.m_CurrentState.ToString()
        m_TraceType = TraceType

        Select Case TraceType
            ' These event types record only the machine and state, which are already captured
            ' above.
            Case SCTraceSwitch.TraceOptions.EnterState, SCTraceSwitch.TraceOptions.Reset, _
                SCTraceSwitch.TraceOptions.StateTransition, SCTraceSwitch.TraceOptions.FinalState

            Case SCTraceSwitch.TraceOptions.ExceptionReceived
                ' ExceptionReceived requires ex to be non-null.
                m_Exception = ex.ToString + ":" + ex.Message

            Case SCTraceSwitch.TraceOptions.MessageReceived
                If Not (msg Is Nothing) Then
                    ' A failing ToString on the message is ignored, and Message then stays
                    ' Nothing.
                    Try
                        m_Msg = msg.ToString()
                    Catch iex As Exception
                    End Try
                End If
                ' MessageReceived requires source to be non-null.
                m_Source = source.ToString

            Case Else
                ' Any other value, including combined flags, is recorded as Undefined.
                ' ToString then matches no case and returns Nothing.
                m_TraceType = SCTraceSwitch.TraceOptions.Undefined
        End Select
    End Sub

    ''' <summary>
    ''' Example: machine type "Pump" with name "P1" gives "Pump (P1)". An empty or missing name
    ''' gives "Pump".
    ''' </summary>
    Private Function FormName() As String
        If Not (m_MachineName Is Nothing) AndAlso (m_MachineName.Length > 0) Then
            Return m_MachineType + " (" + m_MachineName + ")"
        Else
            Return m_MachineType
        End If
    End Function
    ''' <summary>
    ''' Returns Nothing for Undefined events, because no case matches them.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As Text.StringBuilder
        Select Case (m_TraceType)
            Case SCTraceSwitch.TraceOptions.Reset
                Return FormName() + ": State machine reset"
            Case SCTraceSwitch.TraceOptions.FinalState
                Return FormName() + ": In final state"
            Case SCTraceSwitch.TraceOptions.EnterState
                Return FormName() + ": Entering State: " + m_CurrentState
            Case SCTraceSwitch.TraceOptions.StateTransition
                Return FormName() + ": Transition to State: " + m_CurrentState
            Case SCTraceSwitch.TraceOptions.MessageReceived
                sb = New Text.StringBuilder
                sb.Append(FormName())
                sb.Append(": Message Received")
                sb.Append(vbCrLf)
                sb.Append("  for state: ")
                sb.Append(m_CurrentState)
                sb.Append(vbCrLf)
                sb.Append("  Source is: ")
                sb.Append(m_Source)
                sb.Append(vbCrLf)
                sb.Append("  Message is: ")
                If Not (m_Msg Is Nothing) Then
                    sb.Append(m_Msg)
                End If
                Return sb.ToString()
            Case SCTraceSwitch.TraceOptions.ExceptionReceived
                sb = New Text.StringBuilder
                sb.Append(FormName())
                sb.Append(": Exception Received")
                sb.Append(vbCrLf)
                sb.Append("  for state: ")
                sb.Append(m_CurrentState)
                sb.Append(vbCrLf)
                sb.Append("  Exception is: ")
                sb.Append(m_Exception)
                Return sb.ToString()
        End Select
    End Function
End Class
#End Region

#Region "Trace listener"

''' <summary>
''' Collects StateCoder trace events into a DataTable for later inspection or CSV export,
''' instead of writing text.
''' </summary>
Public Class SCTraceListener
    Inherits TraceListener

    ' Load a dataset with copies of the traceevent objects
    Private m_data As DataSet
    Private m_table As DataTable

    ''' <summary>
    ''' An event whose machine name or type equals the matching filter is skipped. An empty
    ''' filter, or an empty value on the event, disables that check.
    ''' </summary>
    Public MachineNameFilter As String
    Public MachineTypeFilter As String

    ' Create a new listener. When trace messages are to be gathered, 
    ' create and instantiate this listener.
    Public Sub New()
        MyBase.New()

        m_data = New DataSet
        m_data.Tables.Add("TraceEvents")
        m_table = m_data.Tables(0)
        m_table.Columns.Add("EventType", GetType(String))
        m_table.Columns.Add("MachineName", GetType(String))
        m_table.Columns.Add("MachineType", GetType(String))
        m_table.Columns.Add("CurrentState", GetType(String))
        m_table.Columns.Add("MessageSource", GetType(String))
        m_table.Columns.Add("Message", GetType(String))
        m_table.Columns.Add("Exception", GetType(String))
    End Sub

    ''' <summary>
    ''' Returns the collected trace information in a dataset
    ''' </summary>
    Public ReadOnly Property GetData() As DataSet
        Get
            Return m_data
        End Get
    End Property

    ''' <summary>
    ''' Tracing state machines doesn't write text messages
    ''' </summary>
    Public Overrides Sub Write(ByVal message As String)
        ' This method intentionally left blank.
    End Sub

    ''' <summary>
    ''' Adds the trace event to the collected trace data
    ''' </summary>
    Public Overrides Sub Write(ByVal message As Object, ByVal category As String)
        ' Only objects traced under the "StateCoder" category are recorded. Everything else is
        ' ignored.
        If (category <> "StateCoder") Then Exit Sub

        Dim EvRow As DataRow
        Dim evtrace As StateCoderTraceEvent

        ' Locking on the listener serializes concurrent writes with DumpCSV on the same
        ' instance.
        SyncLock Me
            Try
                ' An object that is not a StateCoderTraceEvent fails the cast and is dropped
                ' silently.
                evtrace = CType(message, StateCoderTraceEvent)
            Catch
                Return
            End Try

            If Me.MachineNameFilter <> "" Then
                If (evtrace.MachineName <> "") Then
                    If Me.MachineNameFilter = evtrace.MachineName Then
                        Exit Sub
                    End If
                End If
            End If

            If Me.MachineTypeFilter <> "" Then
                If (evtrace.MachineType <> "") Then
                    If Me.MachineTypeFilter = evtrace.MachineType Then
                        Exit Sub
                    End If
                End If
            End If

            EvRow = m_table.NewRow()
            EvRow.BeginEdit()
            EvRow("EventType") = evtrace.EventType
            ' Fields left as Nothing keep the column at DBNull, which DumpCSV writes as an
            ' empty quoted field.
            If Not (evtrace.MachineName Is Nothing) Then
                EvRow("MachineName") = evtrace.MachineName
            End If
            EvRow("MachineType") = evtrace.MachineType
            If Not (evtrace.CurrentState Is Nothing) Then
                EvRow("CurrentState") = evtrace.CurrentState
            End If
            If Not (evtrace.MessageSource Is Nothing) Then
                EvRow("MessageSource") = evtrace.MessageSource
            End If
            If Not (evtrace.Message Is Nothing) Then
                EvRow("Message") = evtrace.Message
            End If
            If Not (evtrace.ExceptionDescription Is Nothing) Then
                EvRow("Exception") = evtrace.ExceptionDescription
            End If
            EvRow.EndEdit()

            m_table.Rows.Add(EvRow)
            ' AcceptChanges keeps every stored row in the Unchanged state.
            m_table.AcceptChanges()
        End SyncLock
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String)
        ' This method intentionally left blank.
    End Sub

    ''' <summary>
    ''' WriteLine adds no line semantics here, so it records exactly as Write does.
    ''' </summary>
    Public Overrides Sub WriteLine(ByVal message As Object, ByVal category As String)
        If (category <> "StateCoder") Then Exit Sub
        Write(message, category)
    End Sub

    ' Clean up listener
    Protected Overloads Overrides Sub Dispose(ByVal IsDisposing As Boolean)

        ' After disposal m_data is Nothing, so GetData returns Nothing.
        If IsDisposing Then
            If Not (m_data Is Nothing) Then
                ' Dispose managed resources.
                m_data.Dispose()
                m_data = Nothing
                m_table = Nothing
            End If
        End If

        GC.SuppressFinalize(Me)
        MyBase.Dispose(IsDisposing)
    End Sub

    ' Dumps the table in CSV format.
    Public Sub DumpCSV(ByVal outputstream As Stream)
        ' The writer is flushed but not disposed, because disposing a StreamWriter would also
        ' close the caller's stream.
        Dim fout As New StreamWriter(outputstream)
        Dim col As DataColumn
        Dim row As DataRow
        ' FirstItem is true only before the first field of a line, so commas go between fields
        ' and never before the first one.
        Dim FirstItem As Boolean = True
        Dim item As Object
        Dim strval As String

        SyncLock Me

            ' Write the columns
            For Each col In m_table.Columns
                If Not FirstItem Then
                    fout.Write(",")
                Else
                    FirstItem = False
                End If
                ' Column names are written quoted, as the header line.
                fout.Write("""" + col.ColumnName + """")
            Next
            fout.WriteLine()

            ' Write the rows
            For Each row In m_table.Rows
                FirstItem = True
                For Each item In row.ItemArray()
                    If Not FirstItem Then
                        fout.Write(",")
                    Else
                        FirstItem = False
                    End If
                    If TypeOf item Is String Then
                        strval = CStr(item)
                        ' Commas inside values are replaced with spaces, so they cannot split
                        ' a field. For example, "a,b" is written as "a b". Quotes are doubled,
                        ' so they cannot end the field.
                        strval = strval.Replace(","c, " "c)
                        strval = strval.Replace("""", """""")
                        fout.Write("""" + strval + """")
                    Else
                        ' Non-string items such as DBNull are written as an empty quoted
                        ' field, which keeps the column count constant on every line.
                        fout.Write("""""")
                    End If
                Next
                fout.WriteLine()
            Next
            fout.Flush()

        End SyncLock
    End Sub

End Class
#End Region
