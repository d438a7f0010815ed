Imports System.IO
Imports System.Threading
Imports Xunit

Public Class TraceTests

    ''' <summary>
    ''' Exists only so that its type name differs from DirectMachine, which lets the type filter be
    ''' tested.
    ''' </summary>
    Private Class OtherMachine
        Inherits DirectMachine
        Public Sub New(ByVal ParamArray states() As DynamicState)
            MyBase.New(states)
        End Sub
    End Class

    ''' <summary>
    ''' Trace.Listeners is shared by the whole process, which is why the Finally block removes the
    ''' listener and sets tracing back to Off for later tests. The returned listener keeps its
    ''' collected rows after removal.
    ''' </summary>
    Private Shared Function Listen(ByVal action As Action(Of SCTraceListener), Optional ByVal nameFilter As String = Nothing, Optional ByVal typeFilter As String = Nothing) As SCTraceListener
        Dim listener As New SCTraceListener With {.MachineNameFilter = nameFilter, .MachineTypeFilter = typeFilter}
        Trace.Listeners.Add(listener)
        Try
            action(listener)
        Finally
            Trace.Listeners.Remove(listener)
            PooledMachine.Level(SCTraceSwitch.TraceOptions.Off)
        End Try
        Return listener
    End Function

    <Fact>
    Public Sub SelectedKindsAreCollectedAndDumpedAsCsv()
        Dim source As New ManualMessageSource
        Dim machine As PooledMachine = PooledMachine.OnSource(source, 1)
        machine.Name = "T1"
        ' Replaces the handler after construction so the first message throws. The comma in the
        ' text checks how CSV output treats it.
        machine.Waiting.OnMessage = Sub(s, m, src)
                                        Throw New InvalidOperationException("bad, input")
                                    End Sub
        Dim listener As SCTraceListener = Listen(
            Sub(collected)
                ' Only these three kinds are traced, which gives exactly one row each for the
                ' message, the exception and the end state.
                PooledMachine.Level(SCTraceSwitch.TraceOptions.MessageReceived Or SCTraceSwitch.TraceOptions.ExceptionReceived Or SCTraceSwitch.TraceOptions.FinalState)
                machine.Start()
                ' The embedded quotes check CSV escaping.
                source.SendMessage("say ""boom""")
                ' The final state is traced after ReachedEndState is raised.
                Assert.True(SpinWait.SpinUntil(Function() collected.GetData.Tables(0).Rows.Count = 3, 10000))
            End Sub)

        ' The machine still reaches Done after the exception, as the FinalState row shows.
        Assert.Equal("bad, input", machine.LastException.Message)
        Dim rows As DataRowCollection = listener.GetData.Tables(0).Rows
        ' Columns run EventType, MachineName, MachineType, CurrentState, MessageSource, Message,
        ' Exception; columns that do not apply to an event are DBNull.
        Assert.Equal(New Object() {"MessageReceived", "T1", "PooledMachine", "Waiting", source.ToString(), "say ""boom""", DBNull.Value}, rows(0).ItemArray)
        Assert.Equal("ExceptionReceived", rows(1)("EventType"))
        Assert.Equal("Waiting", rows(1)("CurrentState"))
        Assert.Contains("bad, input", CStr(rows(1)("Exception")))
        Assert.Equal(New Object() {"FinalState", "T1", "PooledMachine", "Done", DBNull.Value, DBNull.Value, DBNull.Value}, rows(2).ItemArray)

        Dim output As New MemoryStream
        listener.DumpCSV(output)
        ' TrimEnd drops the final line break so that the last element is the FinalState row and
        ' not an empty string.
        Dim lines() As String = Text.Encoding.UTF8.GetString(output.ToArray()).TrimEnd().Split(New String() {Environment.NewLine}, StringSplitOptions.None)
        ' The UTF-8 byte order mark written at the start of the stream is removed before comparing
        ' the header.
        Assert.Equal("""EventType"",""MachineName"",""MachineType"",""CurrentState"",""MessageSource"",""Message"",""Exception""", lines(0).TrimStart(ChrW(&HFEFF)))
        Assert.Equal("""FinalState"",""T1"",""PooledMachine"",""Done"","""","""",""""", lines(lines.Length - 1))
        ' Inner quotes are doubled inside quoted fields, and DBNull is written as an empty quoted
        ' field.
        Assert.Equal("""MessageReceived"",""T1"",""PooledMachine"",""Waiting"",""" & source.ToString() & """,""say """"boom"""""",""""", lines(1))
        ' The comma in the exception text becomes a space, so "bad, input" turns into "bad  input"
        ' with two spaces.
        Assert.Contains("bad  input", lines(2))
    End Sub

    <Fact>
    Public Sub ListenerSkipsFilteredNamesAndTypes()
        Dim listener As SCTraceListener = Listen(
            Sub(collected)
                PooledMachine.Level(SCTraceSwitch.TraceOptions.FinalState)
                ' Each machine enters A on its first message, and the abort then ends it, which
                ' produces a FinalState event; the filters should drop the "skip" name and the
                ' OtherMachine type.
                For Each machine As DirectMachine In New DirectMachine() {New DirectMachine(New TestState("A"), New TestState("B")) With {.Name = "skip"},
                                                                          New DirectMachine(New TestState("A"), New TestState("B")) With {.Name = "keep"},
                                                                          New OtherMachine(New TestState("A"), New TestState("B")) With {.Name = "other"}}
                    machine.SendMessage("x", New ManualMessageSource)
                    machine.AbortStateMachine()
                Next
            End Sub, "skip", "OtherMachine")

        Dim rows As DataRowCollection = listener.GetData.Tables(0).Rows
        ' A single row shows both filters working while FinalState tracing still works for the
        ' "keep" machine.
        Assert.Equal(1, rows.Count)
        Assert.Equal("keep", rows(0)("MachineName"))
    End Sub

    <Fact>
    Public Sub VerboseStateManagerSwitchTracesThePool()
        Dim source As New ManualMessageSource
        Dim machine As PooledMachine = PooledMachine.OnSource(source, 1)
        Dim text As New StringWriter
        Dim listener As New TextWriterTraceListener(text)
        Trace.Listeners.Add(listener)
        Try
            ' The listener is attached only around Start, so the asserted pool lines must be
            ' written while the machine is being started.
            machine.Start()
        Finally
            Trace.Listeners.Remove(listener)
        End Try
        ' With count 1, this single message moves the machine to Done.
        source.SendMessage(1)
        Assert.True(machine.Ended.WaitOne(10000))
        Assert.Contains("StateManager: Shared threads:", text.ToString())
        ' Expects the machine type, then ",-", then the source's text in the pool trace.
        Assert.Contains("PooledMachine,-" & source.ToString(), text.ToString())
    End Sub

End Class
