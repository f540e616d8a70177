Namespace Global.FnetUtilities

    ''' <summary>A command that runs a delegate.</summary>
    Public Class RelayCommand
        Implements ICommand

        ''' <summary>
        ''' The delegate run by Execute, with the parameter given by the command source.
        ''' </summary>
        Private ReadOnly _execute As Action(Of Object)
        Private ReadOnly _canExecute As Predicate(Of Object)

        Public Sub New(execute As Action(Of Object), Optional canExecute As Predicate(Of Object) = Nothing)
            _execute = execute
            _canExecute = canExecute
        End Sub

        ''' <summary>
        ''' Subscribers are attached to CommandManager.RequerySuggested, so WPF asks CanExecute
        ''' again whenever it suggests a requery; the RaiseEvent block is empty, so handlers are
        ''' only notified through RequerySuggested.
        ''' </summary>
        Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
            AddHandler(value As EventHandler)
                AddHandler CommandManager.RequerySuggested, value
            End AddHandler
            RemoveHandler(value As EventHandler)
                RemoveHandler CommandManager.RequerySuggested, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As EventArgs)
            End RaiseEvent
        End Event

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            ' With no predicate the command is always enabled; otherwise the predicate gets the
            ' same parameter Execute will receive.
            Return _canExecute Is Nothing OrElse _canExecute(parameter)
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ' Runs the delegate without calling CanExecute first.
            _execute(parameter)
        End Sub
    End Class

End Namespace

Namespace Global.FnetUtilities

    ''' <summary>The Help command: opens the help contents.</summary>
    Public NotInheritable Class HelpProvider
        ''' <summary>
        ''' The topic passed to HtmlHelpExecuted when Help is run.
        ''' </summary>
        Public Const ContentsTopic As Integer = 199

        ''' <summary>
        ''' Has the ExecutedRoutedEventHandler signature, so it can serve a command binding; sender
        ''' and arguments are not used.
        ''' </summary>
        Public Shared Sub Executed(sender As Object, e As ExecutedRoutedEventArgs)
            FnetResources.HTMLHelp.HtmlHelpExecuted(ContentsTopic)
        End Sub
    End Class

End Namespace
