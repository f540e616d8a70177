Imports Microsoft.Practices.Composite.Logging

''' <summary>
''' The WPF application, and the program's start: the file logger, the shell bootstrapper, then the message loop.
''' </summary>
Public Class Application
    Inherits System.Windows.Application

    ''' <summary>True: a case is opened on a background worker while the status bar shows the progress.</summary>
    Public Property LoadAsync As Boolean = True

    <STAThread()>
    Public Shared Function Main() As Integer
        AFSALogger.Logger = New AFSALogger()
        Try
            Dim app As New Application()
            Call New FlarenetBootstrapper().Run()
            app.Run()
            Return ExitCode.Normal
        Catch ex As Exception
            AFSALogger.LogExceptionStackTrace("Unhandled exception", ex)
            Return ExitCode.FatalException
        End Try
    End Function

    ''' <summary>An error that leaves a handler on the window's thread is logged and shown, and the program goes on.</summary>
    Private Sub Application_DispatcherUnhandledException(sender As Object, e As Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        AFSALogger.LogExceptionStackTrace("Unhandled exception", e.Exception)
        MessageBox.Show(e.Exception.Message, FnetResources.Resources.Wizard_NorneRex, MessageBoxButton.OK, MessageBoxImage.Error)
        e.Handled = True
    End Sub
End Class
