Imports System.IO
Imports Xunit

Public Class TraceTests

    Private Shared Function Listen(ByVal action As Action, Optional ByVal nameFilter As String = Nothing, Optional ByVal typeFilter As String = Nothing) As SCTraceListener
        Dim listener As New SCTraceListener With {.MachineNameFilter = nameFilter, .MachineTypeFilter = typeFilter}
        Trace.Listeners.Add(listener)
        Try
            action()
        Finally
            Trace.Listeners.Remove(listener)
            PooledMachine.Level(SCTraceSwitch.TraceOptions.Off)
        End Try
        Return listener
    End Function

    <Fact>
    Public Sub SelectedKindsAreCollectedAndDumpedAsCsv()
        Dim source As New ManualMessageSource
        Dim machine As PooledMachine = Nothing
        machine = New PooledMachine(
            New TestState("Idle", Sub(s) machine.ActiveMessageSource = source,
                          Sub(s, m, src)
                              Throw New InvalidOperationException("bad, input")
                          End Sub),
            New TestState("Done")) With {.Name = "T1"}
        Dim listener As SCTraceListener = Listen(
            Sub()
                PooledMachine.Level(SCTraceSwitch.TraceOptions.MessageReceived Or SCTraceSwitch.TraceOptions.ExceptionReceived Or SCTraceSwitch.TraceOptions.FinalState)
                machine.Start()
                source.SendMessage("boom")
                Assert.True(machine.Ended.WaitOne(10000))
            End Sub)

        Dim rows As DataRowCollection = listener.GetData.Tables(0).Rows
        Assert.Equal(3, rows.Count)
        Assert.Equal(New Object() {"MessageReceived", "T1", "PooledMachine", "Idle", source.ToString(), "boom", DBNull.Value}, rows(0).ItemArray)
        Assert.Equal("ExceptionReceived", rows(1)("EventType"))
        Assert.Equal("Idle", rows(1)("CurrentState"))
        Assert.Contains("bad, input", CStr(rows(1)("Exception")))
        Assert.Equal(New Object() {"FinalState", "T1", "PooledMachine", "Done", DBNull.Value, DBNull.Value, DBNull.Value}, rows(2).ItemArray)

        Dim output As New MemoryStream
        listener.DumpCSV(output)
        Dim lines() As String = Text.Encoding.UTF8.GetString(output.ToArray()).TrimEnd().Split(New String() {Environment.NewLine}, StringSplitOptions.None)
        Assert.Equal("""EventType"",""MachineName"",""MachineType"",""CurrentState"",""MessageSource"",""Message"",""Exception""", lines(0).TrimStart(ChrW(&HFEFF)))
        Assert.Equal("""FinalState"",""T1"",""PooledMachine"",""Done"","""","""",""""", lines(lines.Length - 1))
        Assert.DoesNotContain("bad, input", lines(2))
        Assert.Contains("bad  input", lines(2))
    End Sub

    <Fact>
    Public Sub ListenerSkipsFilteredNamesAndTypes()
        Dim listener As SCTraceListener = Listen(
            Sub()
                PooledMachine.Level(SCTraceSwitch.TraceOptions.FinalState)
                For Each name As String In New String() {"skip", "keep"}
                    Dim machine As New DirectMachine(New TestState("A", Nothing, Sub(s, m, src) s.MoveTo("B")), New TestState("B")) With {.Name = name}
                    machine.SendMessage("x", New ManualMessageSource)
                Next
                PooledMachine.Collect(New AlwaysSignaledMessageSource, 1)
            End Sub, "skip", "PooledMachine")

        Dim rows As DataRowCollection = listener.GetData.Tables(0).Rows
        Assert.Equal(1, rows.Count)
        Assert.Equal("keep", rows(0)("MachineName"))
    End Sub

    <Fact>
    Public Sub VerboseStateManagerSwitchTracesThePool()
        Dim source As New ManualMessageSource
        source.SendMessage(1)
        Dim text As New StringWriter
        Dim listener As New TextWriterTraceListener(text)
        Trace.Listeners.Add(listener)
        Try
            PooledMachine.Collect(source, 1)
        Finally
            Trace.Listeners.Remove(listener)
        End Try
        Assert.Contains("StateManager: Shared threads:", text.ToString())
        Assert.Contains("PooledMachine,+" & source.ToString(), text.ToString())
    End Sub

End Class
