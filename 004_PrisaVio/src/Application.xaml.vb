Imports System.Configuration
Imports System.IO
Imports System.Security.Policy
Imports System.Windows.Threading
Imports PrisaVio.Localization

Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.

    Public Sub New()
        ' First time up
        If ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal).HasFile = False Then
            ' Must upgrade: https://github.com/dotnet/wpf/issues/1471
            My.MySettings.Default.Upgrade()
        End If

        'Set language first.
        Localization.Language.Initialize()

        AddHandler Dispatcher.UnhandledException,
            Sub(s As Object, eventArgs As DispatcherUnhandledExceptionEventArgs)
                ' Marking it handled keeps the application running after any unhandled UI-thread
                ' exception.
                eventArgs.Handled = True

                ' Exceptions with this frame in their stack trace are dropped silently, with no
                ' dialog.
                If eventArgs.Exception.StackTrace.Contains("#cKb.#cLb.#XKb") Then
                    Exit Sub ' This is a book keeping, external bug.
                End If

                Call WndUnexpectedException.Show(eventArgs.Exception, Application.Current.MainWindow)
            End Sub

        InitializeComponent()
    End Sub

    Public Shared ReadOnly Property MainWindow As MainWindow
        Get
            ' Throws if no MainWindow is currently open.
            Return Application.Current.Windows.OfType(Of MainWindow).First()
        End Get
    End Property

End Class
