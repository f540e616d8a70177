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
End Class
