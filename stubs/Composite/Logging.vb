' Stand-in for the Prism 2 composite application library (Microsoft.Practices.Composite): logging.
Namespace Microsoft.Practices.Composite.Logging

    Public Enum Category
        Debug
        Exception
        Info
        Warn
    End Enum

    Public Enum Priority
        None
        High
        Medium
        Low
    End Enum

    Public Interface ILoggerFacade
        Sub Log(message As String, category As Category, priority As Priority)
    End Interface

    ''' <summary>A logger that drops every entry.</summary>
    Public Class EmptyLogger
        Implements ILoggerFacade

        Public Sub Log(message As String, category As Category, priority As Priority) Implements ILoggerFacade.Log
        End Sub
    End Class

End Namespace
