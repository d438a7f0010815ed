Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

Public Class FormsTests

    ''' <summary>A form that starts a machine when shown and closes when the machine ends.</summary>
    Private Class EndForm
        Inherits Form

        Public ReadOnly Machine As PooledMachine
        Public HandlerThread As Integer
        Private ReadOnly m_Source As New ManualMessageSource

        Public Sub New()
            Machine = PooledMachine.OnSource(m_Source, 1)
            AddHandler Machine.ReachedEndState, AddressOf MachineEnded
        End Sub

        ''' <summary>
        ''' The machine starts only once the form is shown, so the form exists on its UI thread
        ''' before the end handler can run.
        ''' </summary>
        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            Machine.Start()
            m_Source.SendMessage(1)
        End Sub

        Private Sub MachineEnded(ByVal sender As Object)
            HandlerThread = Thread.CurrentThread.ManagedThreadId
            ' Closing the form ends Application.Run, which lets the test's Join return.
            Close()
        End Sub
    End Class

    <Fact>
    Public Sub EndStateHandlerOfAFormRunsOnTheFormsThread()
        Dim form As EndForm = Nothing
        Dim ui As New Thread(Sub()
                                 form = New EndForm()
                                 Application.Run(form)
                             End Sub)
        ' Windows Forms needs a single-threaded apartment on its UI thread.
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(ui.Join(30000))
        Assert.Equal(ui.ManagedThreadId, form.HandlerThread)
        ' Threads(0) is the machine's own thread, so the handler must have been moved onto the
        ' form's thread.
        Assert.NotEqual(form.Machine.Threads(0), form.HandlerThread)
    End Sub

End Class
