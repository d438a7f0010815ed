Option Strict On
Imports System.Reflection

''' <summary>
''' ContainsState attribute used by the state machine to ensure all state objects
''' are available when a state machine is created. The state machine architecture
''' is optimized to work with only one state object at a time, and never more than
''' one state transition per message. This allows the state machine to instantiate
''' all states, and only keep one, making the creation of additional state a rare
''' event.
''' </summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)> _
Public Class ContainsStateAttribute
    Inherits Attribute

    ''' <summary>
    ''' StateTypeName must be the fully qualified type name, because it is matched with
    ''' Assembly.GetType against each loaded assembly.
    ''' </summary>
    Public Sub New(ByVal StateTypeName As String)
        Name = StateTypeName
    End Sub

    Private m_Name As String

    ''' <summary>
    ''' Get or set the name of the state type. The name must be the fully qualified
    ''' name of the state class.
    ''' </summary>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Creates an instance of a state object based on the state name and sets the StateType.
    ''' Called at state machine creation time.
    ''' </summary>
    ''' <param name="StateType">Set to 1 if initial state, 2 if final state, otherwise left unchanged.</param>
    ''' <returns>State object for the state specified. StateInvalidException if state cannot be loaded.</returns>
    Public Function LoadStateObject(ByRef StateType As Integer, ByVal machine As StateMachineBase) As State
        Dim asm As [Assembly]
        Dim asms() As [Assembly] = AppDomain.CurrentDomain.GetAssemblies()
        Dim attr() As Object
        Dim st As State
        Dim itype As Type

        ' Retrieve the classname of the state first. Scans all assemblies to retrieve.
        For Each asm In asms
            ' Assembly.GetType returns Nothing when the name is absent. Only assemblies
            ' already loaded into the current AppDomain are searched, and the first match
            ' wins.
            itype = asm.GetType(m_Name)
            If Not (itype Is Nothing) Then Exit For
        Next

        ' An unresolved name and a type that does not derive from State both raise
        ' StateInvalidException carrying the requested name.
        If itype Is Nothing Then Throw New StateInvalidException(m_Name)

        If (itype.IsSubclassOf(GetType(State)) = False) Then Throw New StateInvalidException(m_Name)

        ' Look for the InitialState and/or final state attributes.
        attr = itype.GetCustomAttributes(False)

        Dim attrobj As Object
        For Each attrobj In attr
            ' StateType 1 marks the initial state and 2 the final state. A state that carries
            ' both attributes, in either order, raises InitialAndEndMatch.
            If TypeOf attrobj Is InitialStateAttribute Then
                If (StateType = 2) Then
                    Throw New StateException("InitialAndEndMatch")
                End If
                StateType = 1
            End If
            If TypeOf attrobj Is FinalStateAttribute Then
                If (StateType = 1) Then
                    Throw New StateException("InitialAndEndMatch")
                End If
                StateType = 2
            End If
        Next

        ' Activator.CreateInstance needs a public parameterless constructor on the state
        ' class.
        st = CType(Activator.CreateInstance(itype), State)
        ' The owning machine is attached before the state is returned to the caller.
        st.SetMachine(machine)

        ' The state is not initialized until the state machine is instantiated.
        Return st
    End Function
End Class
