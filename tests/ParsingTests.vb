Imports System.IO
Imports System.Text
Imports Xunit

Public Class ParsingTests

    Private Shared Function Reader(ByVal text As String, ByVal parser As IMessageParser, ByVal flags As ParsingStreamReaderFlags) As ParsingStreamReader
        Return New ParsingStreamReader(New MemoryStream(Encoding.UTF8.GetBytes(text)), parser, flags)
    End Function

    <Fact>
    Public Sub SingleCharsAtEndOfStreamKeepEveryLine()
        Dim source As ParsingStreamReader = Reader("one" & vbCrLf & "two" & vbCr & "three", New ParsingClass(ParsingType.LineBreak),
                                                   ParsingStreamReaderFlags.ReadSingleChars Or ParsingStreamReaderFlags.QueueFinalChars)
        Dim machine As PooledMachine = PooledMachine.Collect(source, 0)
        Assert.Equal(New Object() {"one", "two", "three", Nothing}, machine.Messages.ToArray())
    End Sub

End Class
