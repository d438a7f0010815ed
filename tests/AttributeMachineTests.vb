Imports Xunit

''' <summary>
''' The test expects AttributeFirst to be entered first, even though ContainsState lists it last.
''' </summary>
<InitialState>
Public Class AttributeFirst
    Inherits State
    Public Overrides Sub MessageReceived(ByVal message As Object, ByVal source As IMessageSource)
        ' Each message moves one state forward, so two messages go First, Middle, Last.
        NextState("AttributeMiddle")
    End Sub
End Class

Public Class AttributeMiddle
    Inherits State
    Public Overrides Sub MessageReceived(ByVal message As Object, ByVal source As IMessageSource)
        NextState("AttributeLast")
    End Sub
End Class

''' <summary>
''' The test expects this type's name to be reported as EndStateName.
''' </summary>
<FinalState>
Public Class AttributeLast
    Inherits State
End Class

''' <summary>
''' The listed names are full type names including the namespace, and their order does not choose
''' the initial state.
''' </summary>
<ContainsState("beldaVan.StateCoder.AttributeMiddle"), ContainsState("beldaVan.StateCoder.AttributeLast"), ContainsState("beldaVan.StateCoder.AttributeFirst")>
Public Class AttributeMachine
    Inherits UnmanagedStateMachine
End Class

''' <summary>
''' NoSuchState names no type, so construction throws StateInvalidException carrying that name.
''' </summary>
<ContainsState("beldaVan.StateCoder.AttributeFirst"), ContainsState("beldaVan.StateCoder.NoSuchState")>
Public Class UnknownTypeMachine
    Inherits UnmanagedStateMachine
End Class

''' <summary>
''' The named type exists but is a machine, not a state, and is refused the same way.
''' </summary>
<ContainsState("beldaVan.StateCoder.AttributeMachine")>
Public Class NotAStateMachine
    Inherits UnmanagedStateMachine
End Class

Public Class AttributeMachineTests

    <Fact>
    Public Sub AttributesBuildTheStateTable()
        Dim visited As New List(Of String)
        ' StateTransitionMonitor is handed the name of each state as it is entered.
        Dim machine As New AttributeMachine With {.StateTransitionMonitor = AddressOf visited.Add}
        Assert.Equal("AttributeLast", machine.EndStateName)
        ' No Start is called, and the assertions follow right away, so each SendMessage is
        ' expected to run its transition on the calling thread.
        machine.SendMessage(1, Nothing)
        machine.SendMessage(2, Nothing)
        Assert.True(machine.MessageReady)
        Assert.Equal(New String() {"AttributeFirst", "AttributeMiddle", "AttributeLast"}, visited.ToArray())
    End Sub

    <Fact>
    Public Sub NameThatIsNoStateTypeIsRefused()
        Assert.Equal("beldaVan.StateCoder.NoSuchState", Assert.Throws(Of StateInvalidException)(Function() New UnknownTypeMachine()).StateName)
        Assert.Equal("beldaVan.StateCoder.AttributeMachine", Assert.Throws(Of StateInvalidException)(Function() New NotAStateMachine()).StateName)
    End Sub

End Class
