' Stand-in for System.Windows.Application of WPF, which Mono lacks. It holds only what the
' program's modules reach when its logic runs under Mono in the tests: the current application
' and the events that Application.xaml.vb handles, and Window, which My.Windows names. No window
' is ever shown.
Namespace System.Windows

    Public Class Application
        Public Shared Property Current As Application
        Public Event Startup As StartupEventHandler
        Public Event [Exit] As ExitEventHandler

        Public Sub New()
            Current = Me
        End Sub
    End Class

    Public Class Window
    End Class

    Public Delegate Sub StartupEventHandler(sender As Object, e As StartupEventArgs)
    Public Delegate Sub ExitEventHandler(sender As Object, e As ExitEventArgs)

    Public Class StartupEventArgs
        Inherits EventArgs
    End Class

    Public Class ExitEventArgs
        Inherits EventArgs
    End Class

End Namespace
