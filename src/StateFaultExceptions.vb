Imports System.Resources
Imports System.Reflection

''' <summary>
''' Base state exception. Note that the definition of an "abort" is left to the
''' individual state. Once all cleanup has been performed (such as closing open files,
''' releasing resources, etc.), the state can throw an abort exception to notify the
''' state machine that it is time to clean up. An abort can be either a successful execution
''' state or an error.
''' </summary>
<Serializable()> Public Class StateException
    Inherits ApplicationException

    ''' <summary>
    ''' A single shared ResourceManager serves StateException and all its subclasses. It is
    ''' created on the first lookup.
    ''' </summary>
    Private Shared m_Resources As Resources.ResourceManager

    Private Shared Sub GetResourceManager()
        If (m_Resources Is Nothing) Then
            ' Strings are looked up under the base name "Ralnorix.StateCoder.Strings" in the
            ' executing assembly.
            m_Resources = New Resources.ResourceManager("Ralnorix.StateCoder.Strings", System.Reflection.Assembly.GetExecutingAssembly)
        End If
    End Sub

    ''' <summary>
    ''' Treats message as a resource key. If the lookup throws or yields nothing, the key itself
    ''' is returned. For example, "InvalidState" comes back unchanged when no resource matches
    ''' it.
    ''' </summary>
    Public Shared Function GetResourceString(ByVal message As String) As String
        Dim resstr As String

        GetResourceManager()
        Try
            resstr = m_Resources.GetString(message)
        Catch
        End Try
        ' In VB, comparing with "" is also true for Nothing, so a missing resource falls back
        ' to the key.
        If (resstr = "") Then
            resstr = message
        End If
        Return resstr
    End Function

    ''' <summary>
    ''' Returns base exception message as resource string
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            ' The constructor message is stored as a key and only localized when read.
            Return GetResourceString(MyBase.Message)
        End Get
    End Property

    ''' <summary>
    ''' The message may be a resource key or literal text. Literal text is returned as-is when
    ''' no resource matches it.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Base constructor with inner exception.
    ''' </summary>
    ''' <param name="message">Message to be recorded by the state machine.</param>
    ''' <param name="InnerException">InnerException. Obtained with ex.InnerException</param>
    Public Sub New(ByVal message As String, ByVal InnerException As Exception)
        MyBase.New(message, InnerException)
    End Sub

End Class

''' <summary>
''' A subclass of StateException that simply flags the state machine to shut down.
''' </summary>
<Serializable()> Public Class StateAbortException
    Inherits StateException

    Public Sub New()
        ' "StateMachineAbort" is the resource key for the abort message.
        MyBase.New("StateMachineAbort")
    End Sub

    Public Sub New(ByVal InnerException As Exception)
        MyBase.New("StateMachineAbort", InnerException)
    End Sub
End Class

''' <summary>
''' State exception thrown when the requested state is not available. This is typically
''' a programming error.
''' </summary>
<Serializable()> Public Class StateInvalidException
    Inherits StateException

    Public Sub New(ByVal StateName As String)
        ' "InvalidState" is the resource key. The state name is kept separately and appended
        ' when Message is read.
        MyBase.New("InvalidState")
        m_State = StateName
    End Sub

    Private m_State As String

    ''' <summary>
    ''' Gets the name of the invalid state that was requested
    ''' </summary>
    Public ReadOnly Property StateName() As String
        Get
            Return m_State
        End Get
    End Property

    Public Overrides ReadOnly Property Message() As String
        Get
            ' The result is the localized text, then ": ", then the requested state name, for
            ' example "<localized InvalidState>: MyStates.Idle".
            Return MyBase.Message + ": " + m_State
        End Get
    End Property

End Class

''' <summary>
''' When a message source has a timeout associated with it if the state machine waits for
''' data and doesn't get it, this exception is passed to the state machine with the source identified,
''' verifying exactly why the state machine was in error.
''' </summary>
<Serializable()> Public Class StateTimeoutException
    Inherits StateException

    Private m_MessageSource As IMessageSource

    ''' <summary>
    ''' Return message source that caused the exception.
    ''' </summary>
    Public ReadOnly Property MessageSource() As IMessageSource
        Get
            Return m_MessageSource
        End Get
    End Property

    Public Sub New(ByVal Source As IMessageSource)
        MyBase.New("MessageSourceTimeout")
        ' The source is stored exactly as passed, so MessageSource returns whatever the caller
        ' supplied, including Nothing.
        m_MessageSource = Source
    End Sub

    Public Sub New(ByVal InnerException As Exception, ByVal Source As IMessageSource)
        MyBase.New("MessageSourceTimeout", InnerException)
        m_MessageSource = Source
    End Sub
End Class
