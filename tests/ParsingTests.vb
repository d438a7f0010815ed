Imports System.IO
Imports System.Text
Imports System.Threading
Imports Xunit

Public Class ParsingTests

    Private Shared Function Reader(ByVal text As String, ByVal parser As IMessageParser, ByVal flags As ParsingStreamReaderFlags) As ParsingStreamReader
        Return New ParsingStreamReader(New MemoryStream(Encoding.UTF8.GetBytes(text)), parser, flags)
    End Function

    Private Shared Function Semicolons(ByVal chars() As Char, ByVal start As Integer, ByRef nextStart As Integer) As Integer
        nextStart = start
        Dim found As Integer = Array.IndexOf(chars, ";"c, start)
        If found < 0 Then Return 0
        nextStart = found + 1
        Return found - start
    End Function

    <Fact>
    Public Sub SingleCharsAtEndOfStreamKeepEveryLine()
        Dim source As ParsingStreamReader = Reader("one" & vbCrLf & "two" & vbCr & "three", New ParsingClass(ParsingType.LineBreak),
                                                   ParsingStreamReaderFlags.ReadSingleChars Or ParsingStreamReaderFlags.QueueFinalChars)
        Dim machine As PooledMachine = PooledMachine.Collect(source, 0)
        Assert.Equal(New Object() {"one", "two", "three", Nothing}, machine.Messages.ToArray())
    End Sub

    <Fact>
    Public Sub LineBreaksEndLinesAndACrAtTheEndWaitsForTheNextRead()
        Dim parser As IMessageParser = New ParsingClass(ParsingType.LineBreak)
        Dim queue As New Queue
        Dim chars() As Char = ("a" & vbCr & "b" & vbLf & "c" & vbCrLf & "d" & vbCr).ToCharArray()
        parser.Parse(queue, chars)
        Assert.Equal(New Object() {"a", "b", "c"}, queue.ToArray())
        Assert.Equal("d" & vbCr, New String(chars))

        chars = (New String(chars) & vbLf & "e").ToCharArray()
        parser.Parse(queue, chars)
        Assert.Equal(New Object() {"a", "b", "c", "d"}, queue.ToArray())
        Assert.Equal("e", New String(chars))
    End Sub

    <Fact>
    Public Sub RegularExpressionKeepsTheTextAfterItsLastMatch()
        Dim machine As PooledMachine = PooledMachine.Collect(Reader("a1b22c", New ParsingClass("\d+"), ParsingStreamReaderFlags.QueueFinalChars), 0)
        Assert.Equal(New Object() {"1", "22", "c", Nothing}, machine.Messages.ToArray())
    End Sub

    <Fact>
    Public Sub CustomParserWithoutFinalCharsDropsTheRest()
        Dim machine As PooledMachine = PooledMachine.Collect(Reader("x;y;z", New ParsingClass(AddressOf Semicolons), ParsingStreamReaderFlags.None), 0)
        Assert.Equal(New Object() {"x", "y", Nothing}, machine.Messages.ToArray())
    End Sub

    <Fact>
    Public Sub ExplicitStartWaitsForStartRead()
        Dim source As ParsingStreamReader = Reader("p" & vbLf & "q" & vbLf, New ParsingClass(ParsingType.LineBreak), ParsingStreamReaderFlags.RequireExplicitStart)
        Thread.Sleep(100)
        Assert.False(source.MessageReady)
        source.StartRead()
        Assert.Equal(New Object() {"p", "q"}, PooledMachine.Collect(source, 2).Messages.ToArray())

        Refused("CantCallStartRead", Sub() Reader("", New ParsingClass(ParsingType.LineBreak), ParsingStreamReaderFlags.None).StartRead())
        Refused("IllegalParameterValue", Sub() source.MaxInternalQueueSize = 31)
    End Sub

End Class
