Imports System.IO
Imports System.Threading
Imports beldaVan.StateCoder

''' <summary>Prints each line of a text file with its number, then the count of lines.</summary>
Module Program

    ''' <summary>
    ''' Main returns 1 when it is not given exactly one argument, and 0 only after the machine has
    ''' reached its end state.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 1 Then
            Console.WriteLine("usage: mono LineNumbers.exe FILE")
            Return 1
        End If

        ' The constructor only stores the file name; the file is opened later, when ReadingState
        ' is entered.
        Dim machine As New LineNumberMachine(args(0))
        ' ReachedEndState is raised on the machine's own thread, so this event carries the finish
        ' back to Main, which would otherwise return before any line is printed.
        Dim done As New ManualResetEvent(False)
        ' The handler is attached before Start, so an end reached quickly is not missed.
        AddHandler machine.ReachedEndState, Sub(sender)
                                                Console.WriteLine("{0} lines", machine.Count)
                                                done.Set()
                                            End Sub
        machine.Start()
        done.WaitOne()
        Return 0
    End Function

End Module

''' <summary>Reads the file line by line on a StateManager thread.</summary>
Public Class LineNumberMachine
    Inherits StateMachine

    Public ReadOnly FileName As String
    Public Count As Integer

    Public Sub New(ByVal fileName As String)
        ' Reading is listed first and does all the work; Finished, which reading moves to at end
        ' of file, has no behaviour of its own.
        MyBase.New(StateMachineFlags.None, New DynamicState() {New ReadingState("Reading"), New FinishedState("Finished")})
        Me.FileName = fileName
    End Sub

End Class

Public Class ReadingState
    Inherits DynamicState

    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub

    Public Overrides Sub EnterState()
        Dim owner As LineNumberMachine = CType(Machine, LineNumberMachine)
        ' FileMode.Open makes a missing file throw here instead of creating an empty one.
        Dim stream As New FileStream(owner.FileName, FileMode.Open, FileAccess.Read)
        ' QueueFinalChars keeps a last line that has no line break. For example, "a" & vbLf & "b"
        ' yields "a", then "b", then Nothing.
        owner.ActiveMessageSource = New ParsingStreamReader(stream, New ParsingClass(ParsingType.LineBreak), ParsingStreamReaderFlags.QueueFinalChars)
    End Sub

    ''' <summary>
    ''' Each message is one line of text without its line break.
    ''' </summary>
    Public Overrides Sub MessageReceived(ByVal message As Object, ByVal source As IMessageSource)
        ' Nothing marks the end of the file.
        If message Is Nothing Then
            NextState("Finished")
            Return
        End If
        Dim owner As LineNumberMachine = CType(Machine, LineNumberMachine)
        ' Count is raised before printing, so numbering starts at 1. The end-state handler reads
        ' the same field as the total.
        owner.Count += 1
        Console.WriteLine("{0,5}: {1}", owner.Count, message)
    End Sub

    Public Overrides Sub ExceptionReceived(ByVal ex As Exception)
        Console.WriteLine("error: {0}", ex.Message)
        ' The base call keeps the machine's default exception handling after the error is printed.
        MyBase.ExceptionReceived(ex)
    End Sub

End Class

Public Class FinishedState
    Inherits DynamicState

    Public Sub New(ByVal name As String)
        MyBase.New(name)
    End Sub

End Class
