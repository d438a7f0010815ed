Imports System.IO
Imports System.Text
Imports System.Threading
Imports Xunit

Public Class ParsingTests

    ''' <summary>A stream whose reads after the first wait for the gate.</summary>
    Private Class GatedStream
        Inherits MemoryStream
        Public ReadOnly Gate As New ManualResetEvent(False)
        Public Reads As Integer
        Public Sub New(ByVal text As String)
            MyBase.New(Encoding.UTF8.GetBytes(text))
        End Sub
        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            Reads += 1
            ' The first read returns at once. Later reads block until Gate is set, which keeps a
            ' read outstanding while StopRead is called.
            If Reads > 1 Then Gate.WaitOne()
            Return MyBase.Read(buffer, offset, count)
        End Function
    End Class

    Private Shared Function Reader(ByVal text As String, ByVal parser As IMessageParser, ByVal flags As ParsingStreamReaderFlags) As ParsingStreamReader
        Return New ParsingStreamReader(New MemoryStream(Encoding.UTF8.GetBytes(text)), parser, flags)
    End Function

    ''' <summary>
    ''' Semicolons returns the length of the next ";"-ended piece and sets nextStart past the ";".
    ''' On "x;y;z", start 0 gives 1 with nextStart 2 ("x"), and start 2 gives 1 with nextStart 4
    ''' ("y").
    ''' </summary>
    Private Shared Function Semicolons(ByVal chars() As Char, ByVal start As Integer, ByRef nextStart As Integer) As Integer
        nextStart = start
        Dim found As Integer = Array.IndexOf(chars, ";"c, start)
        ' At start 4 there is no ";", so the result is 0 and nextStart stays at start.
        If found < 0 Then Return 0
        nextStart = found + 1
        Return found - start
    End Function

    <Fact>
    Public Sub SingleCharsAtEndOfStreamKeepEveryLine()
        ' Both vbCrLf and a lone vbCr end a line. QueueFinalChars keeps "three", and Nothing
        ' follows at the end of the stream.
        Dim source As ParsingStreamReader = Reader("one" & vbCrLf & "two" & vbCr & "three", New ParsingClass(ParsingType.LineBreak),
                                                   ParsingStreamReaderFlags.ReadSingleChars Or ParsingStreamReaderFlags.QueueFinalChars)
        Dim machine As PooledMachine = PooledMachine.Collect(source, 0)
        Assert.Equal(New Object() {"one", "two", "three", Nothing}, machine.Messages.ToArray())
    End Sub

    <Fact>
    Public Sub LineBreaksEndLinesAndACrAtTheEndWaitsForTheNextRead()
        Dim parser As IMessageParser = New ParsingClass(ParsingType.LineBreak)
        Dim queue As New Queue
        ' "a", "b" and "c" are queued. "d" & vbCr is handed back in chars, because a vbLf may
        ' still follow in the next read.
        Dim chars() As Char = ("a" & vbCr & "b" & vbLf & "c" & vbCrLf & "d" & vbCr).ToCharArray()
        parser.Parse(queue, chars)
        Assert.Equal(New Object() {"a", "b", "c"}, queue.ToArray())
        Assert.Equal("d" & vbCr, New String(chars))

        ' The appended vbLf completes "d" as a line, and "e" is left over for the next call.
        chars = (New String(chars) & vbLf & "e").ToCharArray()
        parser.Parse(queue, chars)
        Assert.Equal(New Object() {"a", "b", "c", "d"}, queue.ToArray())
        Assert.Equal("e", New String(chars))

        ' "é" takes two UTF-8 bytes, here bytes 1024 and 1025. The test expects the line to arrive
        ' whole, with the character intact.
        Dim split As String = New String("a"c, 1023) & "é"
        Dim machine As PooledMachine = PooledMachine.Collect(Reader(split & vbLf, New ParsingClass(ParsingType.LineBreak), ParsingStreamReaderFlags.None), 0)
        Assert.Equal(New Object() {split, Nothing}, machine.Messages.ToArray())
    End Sub

    <Fact>
    Public Sub RegularExpressionKeepsTheTextAfterItsLastMatch()
        ' "\d+" matches "1" and "22", and "a" and "b" are not queued. QueueFinalChars keeps the
        ' "c" after the last match.
        Dim machine As PooledMachine = PooledMachine.Collect(Reader("a1b22c", New ParsingClass("\d+"), ParsingStreamReaderFlags.QueueFinalChars), 0)
        Assert.Equal(New Object() {"1", "22", "c", Nothing}, machine.Messages.ToArray())
    End Sub

    <Fact>
    Public Sub CustomParserWithoutFinalCharsDropsTheRest()
        ' Without QueueFinalChars, the "z" after the last ";" is dropped.
        Dim machine As PooledMachine = PooledMachine.Collect(Reader("x;y;z", New ParsingClass(AddressOf Semicolons), ParsingStreamReaderFlags.None), 0)
        Assert.Equal(New Object() {"x", "y", Nothing}, machine.Messages.ToArray())
    End Sub

    <Fact>
    Public Sub ExplicitStartWaitsForStartRead()
        ' RequireExplicitStart delivers nothing until StartRead, even after the 100 ms pause.
        Dim source As ParsingStreamReader = Reader("p" & vbLf & "q" & vbLf, New ParsingClass(ParsingType.LineBreak), ParsingStreamReaderFlags.RequireExplicitStart)
        Thread.Sleep(100)
        Assert.False(source.MessageReady)
        source.StartRead()
        Assert.Equal(New Object() {"p", "q"}, PooledMachine.Collect(source, 2).Messages.ToArray())

        ' StartRead is refused on a reader built without RequireExplicitStart.
        Refused("CantCallStartRead", Sub() Reader("", New ParsingClass(ParsingType.LineBreak), ParsingStreamReaderFlags.None).StartRead())
        Refused("IllegalParameterValue", Sub() source.MaxInternalQueueSize = 31)

        Dim gated As New GatedStream("ab")
        Dim stopped As New ParsingStreamReader(gated, New ParsingClass(ParsingType.LineBreak), ParsingStreamReaderFlags.QueueFinalChars)
        ' The reader is blocked in its second read when StopRead is called.
        Assert.True(SpinWait.SpinUntil(Function() gated.Reads = 2, 10000))
        stopped.StopRead()
        gated.Gate.Set()
        Thread.Sleep(200)
        ' "ab" from the first read and the closing Nothing still arrive, and nothing is ready
        ' after them.
        Assert.Equal(New Object() {"ab", Nothing}, PooledMachine.Collect(stopped, 0).Messages.ToArray())
        Assert.False(stopped.MessageReady)
    End Sub

End Class
